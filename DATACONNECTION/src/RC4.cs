/*
 * Runs the RC4 stream cipher over a byte array: the key permutes a 256-byte state, then each data
 * byte is XORed with the next keystream byte, so a second call with the same key restores the
 * input.
 */
namespace Usb30
{
    /// <summary>
    /// RC4 ストリーム暗号（暗号化と復号は同じ処理）
    /// </summary>
    static class RC4
    {
        public static byte[] Encrypt(byte[] key, byte[] data)
        {
            // Key-scheduling
            byte[] s = new byte[256];
            for (int i = 0; i < 256; i++) s[i] = (byte)i;
            for (int i = 0, j = 0; i < 256; i++)
            {
                // An empty key makes key.Length zero, so this modulo throws DivideByZeroException.
                j = (j + s[i] + key[i % key.Length]) & 0xFF;
                byte t = s[i]; s[i] = s[j]; s[j] = t;
            }

            // Keystream XOR
            byte[] result = new byte[data.Length];
            for (int n = 0, i = 0, j = 0; n < data.Length; n++)
            {
                i = (i + 1) & 0xFF;
                j = (j + s[i]) & 0xFF;
                byte t = s[i]; s[i] = s[j]; s[j] = t;
                result[n] = (byte)(data[n] ^ s[(s[i] + s[j]) & 0xFF]);
            }
            return result;
        }
    }
}
