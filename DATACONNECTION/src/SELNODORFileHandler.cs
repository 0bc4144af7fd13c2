/*
 * Decompresses an entire gzip buffer into a new byte array and reports the outcome with an
 * inverted flag: true means failure, false means success.
 */
using System.IO;
using System.IO.Compression;

namespace Usb30Library
{
    /// <summary>
    /// .selnodor ファイル（gzip）の展開
    /// </summary>
    static class SELNODORFileHandler
    {
        /// <summary>
        /// gzip データを全て展開する（ヘッダの修復は呼び出し側）
        /// </summary>
        /// <returns>true:エラー,false;正常</returns>
        public static bool GZipDecompress(byte[] buffer, out byte[] expanded)
        {
            // Cleared first so that every failure leaves expanded null.
            expanded = null;
            try
            {
                using (GZipStream gRead = new GZipStream(new MemoryStream(buffer), CompressionMode.Decompress))
                using (MemoryStream output = new MemoryStream())
                {
                    gRead.CopyTo(output);
                    expanded = output.ToArray();
                }
                return false;
            }
            catch
            {
                // Any exception, whether from corrupt or truncated data or a null buffer, is
                // turned into the failure result.
                return true;
            }
        }
    }
}
