/*
 * Holds the Windows-1251 encoding used for Ozi files and a helper that replaces each comma in a
 * string with the character decoded from one fixed byte in that code page. If that decoding comes
 * out empty, a plain comma is used instead, and a null input returns null.
 */
using System.Text;

namespace GaldaTix.MapMarket.Track
{
    public static class OziUtils
    {
        public static readonly Encoding OziEncoding;
        private static readonly string ReplaceComma;

        static OziUtils()
        {
            OziEncoding = Encoding.GetEncoding(1251);

            ReplaceComma = OziEncoding.GetString(new byte[] { 209 });
            if (ReplaceComma.Length == 0)
                // ReSharper disable LocalizableElement
                ReplaceComma = ",";
            // ReSharper restore LocalizableElement
        }

        public static string RemoveComma(string s)
        {
            if (s == null)
                return null;

            return s.Replace(",", ReplaceComma);
        }
    }
}
