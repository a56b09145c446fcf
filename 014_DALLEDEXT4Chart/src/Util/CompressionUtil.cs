using System.IO;
using System.IO.Compression;

namespace DALLEDEX.T4Chart.Util
{
    /// <summary>
    /// Deflate compression of byte buffers (stored chart data, scripts saved compressed).
    /// </summary>
    internal static class CompressionUtil
    {
        public static byte[] CompressBytes(byte[] data)
        {
            return CompressBytes(data, data.Length);
        }

        /// <summary>
        /// Compresses the first count bytes of data.
        /// </summary>
        public static byte[] CompressBytes(byte[] data, int count)
        {
            using (var output = new MemoryStream())
            {
                using (var deflate = new DeflateStream(output, CompressionMode.Compress, true))
                    deflate.Write(data, 0, count);
                return output.ToArray();
            }
        }

        public static byte[] UncompressBytes(byte[] data)
        {
            using (var input = new MemoryStream(data, false))
            using (var deflate = new DeflateStream(input, CompressionMode.Decompress))
            using (var output = new MemoryStream())
            {
                deflate.CopyTo(output);
                return output.ToArray();
            }
        }
    }
}
