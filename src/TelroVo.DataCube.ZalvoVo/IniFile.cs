/*
 * Reads string values from an INI file through the Win32 GetPrivateProfileString call, with the
 * file path fixed when the object is constructed.
 */
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Holds only the path; nothing read from the file is kept between calls.
    /// </summary>
    internal class IniFile
    {
        private readonly string m_IniFile;

        public IniFile(string fileName)
        {
            m_IniFile = fileName;
        }

        /// <summary>
        /// With inWindowsDir set, the name is joined to the Windows directory returned by
        /// GetWindowsDirectory; otherwise it is used as given, like the one-argument constructor.
        /// </summary>
        public IniFile(string fileName, bool inWindowsDir)
        {
            if (inWindowsDir)
            {
                var returnStr2 = new StringBuilder(100000);
                GetWindowsDirectory(returnStr2, returnStr2.Capacity);
                m_IniFile = Path.Combine(returnStr2.ToString(), fileName);
            }
            else
            {
                m_IniFile = fileName;
            }
        }

        public string GetFileName()
        {
            return m_IniFile;
        }

        [DllImport("KERNEL32.DLL")]
        private static extern int GetPrivateProfileString(string applicationName,
                                                          string keyName,
                                                          string defaultValue,
                                                          StringBuilder returnedString,
                                                          int size,
                                                          string fileName);

        [DllImport("KERNEL32.DLL")]
        private static extern int GetWindowsDirectory(StringBuilder returnedString, int size);

        public string GetString(string section, string key, string defaultValue)
        {
            return GetProfileEntry(section, key, defaultValue);
        }

        /// <summary>
        /// The unusual default acts as a marker: GetPrivateProfileString copies the default when
        /// the section or key is absent, so getting it back yields null. A stored value equal to
        /// the marker also reads as null.
        /// </summary>
        public string GetString(string section, string key)
        {
            var returnVal = GetProfileEntry(section, key, "|xxx||xxx||xxx||xxx|");
            if (returnVal == "|xxx||xxx||xxx||xxx|") return null;

            return returnVal;
        }

        /// <summary>
        /// Values longer than the 100000-character buffer are cut off, and the count returned by
        /// the API is not looked at.
        /// </summary>
        private string GetProfileEntry(string section, string key, string defaultValue)
        {
            var returnValue = new StringBuilder(100000);
            GetPrivateProfileString(section, key, defaultValue, returnValue, returnValue.Capacity, m_IniFile);
            return returnValue.ToString();
        }
    }
}
