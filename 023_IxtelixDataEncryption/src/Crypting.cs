namespace System.Text
{
    /// <summary>
    /// Reversible text encoding of the encrypted columns and dump lines (the callers' Encode and
    /// Decode of Ixtelix.Coding). The text's UTF-8 bytes are combined (XOR) with the key's bytes
    /// and written as Base64 together with the key, so Decode needs no key: every stored value
    /// reads back through the keyless Decode, as the callers do. An encoded text starts with "#":
    /// the dump reader knows an encoded dump by its first line starting so.
    /// </summary>
    public static class Crypting
    {
        private const string DefaultKey = "Ixtelix";

        public static string Encode(string value)
        {
            return Encode(value, DefaultKey);
        }

        public static string Encode(string value, string key)
        {
            if (value == null) return null;
            if (string.IsNullOrEmpty(key)) key = DefaultKey;
            byte[] keyBytes = Encoding.UTF8.GetBytes(key);
            byte[] data = Encoding.UTF8.GetBytes(value);
            if (keyBytes.Length > byte.MaxValue) throw new ArgumentException("Der Schlüssel ist zu lang.", nameof(key));

            byte[] result = new byte[1 + keyBytes.Length + data.Length];
            result[0] = (byte)keyBytes.Length;
            Array.Copy(keyBytes, 0, result, 1, keyBytes.Length);
            for (int i = 0; i < data.Length; i++)
            {
                result[1 + keyBytes.Length + i] = (byte)(data[i] ^ keyBytes[i % keyBytes.Length]);
            }
            return "#" + Convert.ToBase64String(result);
        }

        /// <summary>
        /// Throws FormatException for text that Encode did not produce.
        /// </summary>
        public static string Decode(string value)
        {
            if (value == null) return null;
            byte[] raw = Convert.FromBase64String(value.StartsWith("#", StringComparison.Ordinal) ? value.Substring(1) : value);
            int keyLength = raw.Length > 0 ? raw[0] : 0;
            if (keyLength == 0 || raw.Length < 1 + keyLength) throw new FormatException("Der Wert ist nicht codiert.");

            byte[] data = new byte[raw.Length - 1 - keyLength];
            for (int i = 0; i < data.Length; i++)
            {
                data[i] = (byte)(raw[1 + keyLength + i] ^ raw[1 + (i % keyLength)]);
            }
            return Encoding.UTF8.GetString(data);
        }
    }
}
