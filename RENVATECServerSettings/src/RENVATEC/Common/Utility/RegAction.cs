using Microsoft.Win32;

namespace RENVATEC.Common.Utility
{
    /// <summary>
    /// Reads and writes values under the current user's registry key of the application.
    /// </summary>
    public static class RegAction
    {
        /// <summary>The key used when no key path is given.</summary>
        public const string DefaultKeyPath = @"Software\RENVATEC";

        /// <summary>
        /// Sets the value <paramref name="name"/> under HKEY_CURRENT_USER\<paramref name="keyPath"/>
        /// (the default key when it is null), creating the key if needed.
        /// </summary>
        public static void SetRegValue(string keyPath, string name, object value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(keyPath ?? DefaultKeyPath))
            {
                key.SetValue(name, value);
            }
        }

        /// <summary>
        /// The value <paramref name="name"/> under HKEY_CURRENT_USER\<paramref name="keyPath"/>
        /// (the default key when it is null), or null when the key or value is not there.
        /// </summary>
        public static object GetRegValue(string keyPath, string name)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyPath ?? DefaultKeyPath))
            {
                return key == null ? null : key.GetValue(name);
            }
        }
    }
}
