/*
 * Reads and writes typed values in one INI file through the Windows kernel32 private-profile
 * functions, using the path given at construction. Setters turn each value into text: booleans
 * become "1" or "0", and doubles have commas replaced by periods. Getters read through fixed
 * 256-character buffers, so longer values are cut off. Integers and booleans are parsed by
 * GetPrivateProfileInt, and a boolean is true for any non-zero number.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace IniFiles
{
    public class IniFile
    {
        /// <summary>
        /// Every call reads this field, so assigning a new path sends all later reads and writes to
        /// that file.
        /// </summary>
        public string path;

        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileInt(string section, string key, int val, string filePath);
        [DllImport("kernel32")]
        private static extern long GetPrivateProfileSection(string section, [Out] char[] returnedstring, int size, string filepath);

        public IniFile(string INIPath)
        {
            path = INIPath;
        }

        public void SetValue(string Section, string Key, string Value) // String, string, String
        {
            WritePrivateProfileString(Section, Key, Value, path);
        }

        public void SetIntValue(string Section, string Key, int Value) // String, string, Integer
        {
            string IntValue = System.Convert.ToString(Value);
            WritePrivateProfileString(Section, Key, IntValue, path);
        }

        public void SetBoolValue(string Section, string Key, bool Value)  // String, string, Boolean
        {
            if (Value)
            {
                // "1" and "0" are the forms GetBoolValue reads back as true and false.
                WritePrivateProfileString(Section, Key, "1", path);
            }
            else
            {
                WritePrivateProfileString(Section, Key, "0", path);
            }
        }

        public void SetDoubleValue(string Section, string Key, double Value) // String, string, double
        {
            string DoubleValue = System.Convert.ToString(Value);
            // Convert.ToString follows the current culture, so under a comma-decimal culture 2.5
            // comes out as "2,5" and is rewritten here to "2.5".
            DoubleValue = DoubleValue.Replace(',', '.');
            WritePrivateProfileString(Section, Key, DoubleValue, path);
        }

        public string GetStringValue(string Section, string Key, string Default)  // String, string, String
        {
            var RetVal = new StringBuilder(256);
            // When the key is missing, the API copies Default into the buffer instead; at most 255
            // characters and a terminator fit.
            GetPrivateProfileString(Section, Key, Default, RetVal, 256, path);
            return RetVal.ToString();
        }

        public int GetIntValue(string Section, string Key, int Default) // String, string, integer
        {
            // A missing key returns Default unchanged.
            return GetPrivateProfileInt(Section, Key, Default, path);
        }

        public bool GetBoolValue(string Section, string Key, bool Default) // String, string, boolean
        {
            // The default is passed as 1 or 0, so a missing key gives back Default; a stored "2"
            // reads true and "0" reads false.
            if (Default == true)
            {
                return GetPrivateProfileInt(Section, Key, 1, path) != 0;
            }
            else
            {
                return GetPrivateProfileInt(Section, Key, 0, path) != 0;
            }
        }

        public string GetSection(string Section)   // String
        {
            char[] RetVal = new char[256]; // The section's key=value lines, each ended by '\0'
            GetPrivateProfileSection(Section, RetVal, RetVal.Length, path);
            // Only the unused trailing nulls are removed, so the '\0' separators between lines
            // stay in the result; a section longer than the buffer is cut off.
            return new string(RetVal).TrimEnd('\0');
        }

        /// <summary>
        /// True when the key is present with a non-empty value.
        /// </summary>
        public bool HasValue(string Section, string Key)
        {
            var RetVal = new StringBuilder(256);
            GetPrivateProfileString(Section, Key, "", RetVal, 256, path);
            // A key written as "Key=" and a key that is missing both leave the buffer empty, so
            // both count as absent.
            if (RetVal.Length == 0)
            {
                return false;
            }
            else
                return true;
        }
   }
}
