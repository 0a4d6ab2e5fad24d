using System;
using System.Security.Cryptography;
using System.Text;

namespace TelroVo.DataCube.ZalvoVo
{
    public static class DataCubeHelper
    {
        #region private Fields and Props
        private const int _SaltStart = 5;

        private const int _SaltLength = 4;
        private const int _MaxMinutesTest = 2;

        private static string _GenerateRandomHexString(int length)
        {
            char[] stringChars = new char[length];

            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                byte[] randomBytes = new byte[length];
                rng.GetBytes(randomBytes);

                for (int i = 0; i < length; i++)
                {
                    stringChars[i] = "0123456789abcdef"[randomBytes[i] % "0123456789abcdef".Length];
                }
            }

            return new string(stringChars);
        }

        private static string _CreateDateString(int diffMinutes)
        {
            var now = DateTime.Now;
            now = now.AddMinutes(diffMinutes);
            return now.ToString(@"yyyyMMddHHmm");
        }

        private static string _CombineSalt(string salt, string data)
        {
            return data.Substring(0, _SaltStart) + salt + data.Substring(_SaltStart);
        }

        private static string _ExtractSalt(string key)
        {
            return key.Substring(_SaltStart, _SaltLength);
        }

        private static string _GenerateHash(string salt, string date)
        {
            using (var sha1 = SHA1.Create())
            {
                var hashData = sha1.ComputeHash(Encoding.UTF8.GetBytes(_CombineSalt(salt, date)));
                var hash = new StringBuilder();

                foreach (var b in hashData)
                {
                    hash.Append(b.ToString("x2"));
                }
                return _CombineSalt(salt, hash.ToString());
            }
        }

        private static string _GenerateKey()
        {
            var salt = _GenerateRandomHexString(_SaltLength);
            var date = _CreateDateString(0);
            return _GenerateHash(salt, date);
        }
        #endregion private Fields and Props

        public static bool CheckKey(string key)
        {
            var comp = StringComparison.CurrentCultureIgnoreCase; 

            var salt = _ExtractSalt(key);
            var equal = _GenerateHash(salt, _CreateDateString(0)).Equals(key, comp);

            if (!equal)
            {
                for (var i = 1; i <= _MaxMinutesTest; i++)
                {
                    equal = _GenerateHash(salt, _CreateDateString(i * -1)).Equals(key, comp);
                    if (equal)
                        break;
                }
            }

            return equal;
        }
    }
}
