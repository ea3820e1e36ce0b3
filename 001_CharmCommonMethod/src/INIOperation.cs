using System.Text;
using System.Runtime.InteropServices;

namespace CharmCommonMethod
{
    /// <summary>
    /// Summary description for INI file operation.
    /// </summary>
    public static class INIOperation
    {
        /// <summary>
        /// Writes a value to the INI file
        /// </summary>
        /// <param name="section">The section name.</param>
        /// <param name="key">The key name.</param>
        /// <param name="value">The value.</param>
        /// <param name="filePath">The INI file path.</param>
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
        private static extern long WritePrivateProfileString(string section, string key, string value, string filePath);
        /// <summary>
        /// Writes a value to the INI file
        /// </summary>
        /// <param name="filePath">The INI file path.</param>
        /// <param name="section">The section name.</param>
        /// <param name="key">The key name.</param>
        /// <param name="value">The value.</param>
        public static void WriteValue(string filePath, string section, string key, string value)
        {
            WritePrivateProfileString(section, key, value, filePath);
        }

        /// <summary>
        /// Reads a value from the INI file
        /// </summary>
        /// <param name="section">The section name.</param>
        /// <param name="key">The key name.</param>
        /// <param name="def">The default value.</param>
        /// <param name="retVal">The buffer receiving the value.</param>
        /// <param name="size">The buffer size.</param>
        /// <param name="filePath">The INI file path.</param>
        /// <returns>Number of characters copied.</returns>
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, string key, string def, System.Text.StringBuilder retVal, int size, string filePath);
        /// <summary>
        /// Reads a value from the INI file
        /// </summary>
        /// <param name="filePath">The INI file path.</param>
        /// <param name="section">The section name.</param>
        /// <param name="key">The key name.</param>
        /// <returns>Key value.</returns>
        public static string ReadValue(string filePath, string section, string key)
        {
            //Each line has in maximum 500 chars
            System.Text.StringBuilder temp = new System.Text.StringBuilder(500);
            GetPrivateProfileString(section, key, "", temp, 500, filePath);
            return temp.ToString();
        }
    }
}
