using System;
using System.Text;

namespace Common.Crypt
{
    // The reversible encoding of the login stored in PREF_LgCfg.cfg: the UTF-8 bytes are mixed
    // with a running key and written as Base64; Dec undoes Enc, and Dec("") is "".
    public class SimpleEncoding
    {
        private const String Key = "PREF_LgCfg";

        public String Enc(String s)
        {
            if (s == null || s.Length == 0)
            {
                return "";
            }
            return Convert.ToBase64String(Mix(Encoding.UTF8.GetBytes(s)));
        }

        public String Dec(String s)
        {
            if (s == null || s.Length == 0)
            {
                return "";
            }
            return Encoding.UTF8.GetString(Mix(Convert.FromBase64String(s)));
        }

        private static byte[] Mix(byte[] b)
        {
            for (Int32 i = 0; i < b.Length; i++)
            {
                b[i] = (byte)(b[i] ^ Key[i % Key.Length] ^ (i * 31));
            }
            return b;
        }
    }
}
