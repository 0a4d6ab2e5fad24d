namespace TelroVo.DataCube.Parameter
{
    public static class StringExtensions
    {
        /// <summary>
        /// Reads a value that the profile stores protected (see Profile.Base64Decode).
        /// </summary>
        public static string Base64Decode(this string value)
        {
            return Profile.Base64Decode(value);
        }
    }
}
