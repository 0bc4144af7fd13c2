/*
 * Static byte-array helpers: whole-file read and write, a reversible byte reordering with a fixed
 * stride, and GZip compression and decompression over in-memory streams. ShuffleEX and the GZip
 * methods share one result convention: false for success, true when any exception was caught. Each
 * hands its output back through a ref array that it assigns a new array to rather than filling the
 * old one. CompressException carries a message prefixed with its own type name.
 */
using System;
using System.IO;
using System.IO.Compression;	//gzip

namespace DATACONNECTION
{
    class CompressException : System.ApplicationException
    {
        public CompressException(string msg="") : base("CompressException : " + msg){
        }
    }

    static class Compress
    {
        // [ファイル操作]

        /// <summary>
        /// 指定したファイルを読み込みバイト配列で返す
        /// </summary>
        /// <param name="fileName">ファイル名</param>
        /// <returns>バイト配列</returns>
        public static byte[] ReadFileStream(string fileName)
        {
            byte[] byteArray;
            // FileMode.Open requires the file to exist. Errors from opening or reading reach the
            // caller, unlike the bool-returning methods below.
            using (FileStream fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read))
            {
                byteArray = new byte[fileStream.Length];
                fileStream.Read(byteArray, 0, byteArray.Length);
            }
            return byteArray;
        }

        /// <summary>
        /// 指定したバイト配列を指定したパスにファイルに書き込む
        /// </summary>
        /// <param name="fileName">ファイルを書き込むパス</param>
        /// <param name="byteArray">書き込むバイト配列</param>
        public static void WriteFileStream(string fileName, byte[] byteArray)
        {
            // FileMode.Create replaces any existing file, so the file ends up exactly the array's
            // length.
            using (FileStream fileStream = new FileStream(fileName, FileMode.Create, FileAccess.Write))
            {
                fileStream.Write(byteArray, 0, byteArray.Length);
            }
        }

        /// <summary>
        /// With pShuffle true, the last fLength % pPattern bytes go reversed to the front. The rest
        /// is read in pPattern runs of fWorkCnt bytes, and run i lands on every pPattern-th slot
        /// starting at offset pPattern-1-i after that head. With pShuffle false the same index
        /// pairs are used in the other direction, so unshuffling with the same pPattern restores
        /// the input. A pPattern of zero divides by zero and returns true.
        /// </summary>
        public static bool ShuffleEX(byte[] pIBuffer, ref byte[] pOBuffer, bool pShuffle,int pPattern)
        {

            try
            {
                int fLength = pIBuffer.Length;
                int fWorkCnt;
                int fInPtr;
                int fOutPtr;
                pOBuffer = new byte[fLength];
                // For 10 bytes and pPattern 3, fWorkCnt is 3 and fAmari is 1. Shuffling puts input
                // 9 at output 0, inputs 0-2 at outputs 3, 6 and 9, inputs 3-5 at 2, 5 and 8, and
                // inputs 6-8 at 1, 4 and 7.
                fWorkCnt = fLength / pPattern;
                int fAmari = fLength % pPattern;
                if (pShuffle)
                {
                    if (fAmari != 0)
                    {
                        for (int i = 0; i < fAmari; i++)
                        {
                            pOBuffer[i] = pIBuffer[fLength - i - 1];
                        }
                    }
                    for (int i = 0; i < pPattern; i++)
                    {
                        for (int j = 0; j < fWorkCnt; j++)
                        {
                            fOutPtr = j * pPattern + (pPattern - i - 1) + fAmari;
                            fInPtr = i * fWorkCnt + j;
                            pOBuffer[fOutPtr] = pIBuffer[fInPtr];
                        }
                    }
                }
                else
                {
                    if (fAmari != 0)
                    {
                        for (int i = 0; i < fAmari; i++)
                        {
                            pOBuffer[fLength - i - 1] = pIBuffer[i];
                        }
                    }
                    for (int i = 0; i < pPattern; i++)
                    {
                        for (int j = 0; j < fWorkCnt; j++)
                        {
                            fOutPtr = j * pPattern + (pPattern - i - 1) + fAmari;
                            fInPtr = i * fWorkCnt + j;
                            // Swapping which index reads and which writes makes this loop the
                            // exact inverse of the shuffle loop above.
                            pOBuffer[fInPtr] = pIBuffer[fOutPtr];
                        }
                    }

                }
                return false;
            }
            catch
            {
                return true;
            }
      
        }


        /// <summary>
        /// 指定したバイト配列をGZip圧縮する
        /// </summary>
        /// <param name="byteArray">圧縮するバイト配列</param>
        /// <param name="compressBuffer">圧縮先を受けるバッファ</param>
        /// <returns>true:エラー,false;正常</returns>
        public static bool GZipCompress(byte[] byteArray, ref byte[] compressBuffer)
        {
            try
            {
                MemoryStream msCompress = new MemoryStream();

                // leaveOpen true keeps msCompress usable after the GZip stream is disposed. The
                // dispose must happen before ToArray, because it writes the final compressed block
                // and trailer.
                using (GZipStream gzipStream
                    = new GZipStream(msCompress, CompressionMode.Compress, true))
                {
                    gzipStream.Write(byteArray, 0, byteArray.Length);
                }
                compressBuffer = msCompress.ToArray();
                return false;
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// 指定したバイト配列をGZip圧縮解除する
        /// </summary>
        /// <param name="byteArray">圧縮を解除するバイト配列</param>
        /// <param name="decompressBuffer">解凍先を設定するバッファ(サイズ指定は必須)</param>
        /// <returns>true:エラー,false;正常</returns>
        public static bool GZipDecompress(byte[] byteArray, ref byte[] decompressBuffer)
        {
            try
            {
                // The incoming length of decompressBuffer caps the output, so the caller must pass
                // a buffer at least as large as the expected data. Read may return part of the
                // data, so it is called until the stream ends or the buffer is full; the result is
                // then resized to the byte count read.
                byte[] bufWork = new byte[decompressBuffer.Length];
                int bufferSize = 0, readSize;
                using (GZipStream gRead = new GZipStream(new MemoryStream(byteArray), CompressionMode.Decompress))
                {
                    // The loop stops when Read returns 0 or the buffer is full, so decompressed
                    // data beyond the incoming buffer length is not read. A zero-length buffer
                    // yields an empty result.
                    while (bufferSize < bufWork.Length && (readSize = gRead.Read(bufWork, bufferSize, bufWork.Length - bufferSize)) > 0)
                    {
                        bufferSize += readSize;
                    }
                }
                decompressBuffer = new byte[bufferSize];
                Array.Copy(bufWork, 0, decompressBuffer, 0, bufferSize);
                return false;
            }
            catch
            {
                // On failure decompressBuffer still holds the array the caller passed in.
                return true;
            }
        }

    }

}
