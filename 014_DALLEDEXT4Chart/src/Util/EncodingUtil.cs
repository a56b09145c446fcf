using System.Collections.Generic;
using System.IO;

namespace DALLEDEX.T4Chart.Util
{
    /// <summary>
    /// Variable-length integers: 7 bits per byte, low bits first, with the high bit set on every
    /// byte but the last. Example: 300 encodes as 0xAC 0x02.
    /// </summary>
    internal static class EncodingUtil
    {
        /// <summary>
        /// Encodes the given 32-bit integer value using variable-bytecount encoding.
        /// </summary>
        public static byte[] Encode7BitInt(int value)
        {
            List<byte> bytes = new List<byte>();
            // The unsigned cast makes the shift fill with zeros so the loop ends; negatives take
            // the full width, so -1 is five bytes ending in 0x0F.
            uint v = (uint)value;
            while (v >= 0x80)
            {
                // The byte cast keeps only the low 8 bits, and the 0x80 flag marks that more bytes
                // follow.
                byte b = (byte)(v | 0x80);
                bytes.Add(b);
                v >>= 7;
            }
            bytes.Add((byte)v);
            return bytes.ToArray();
        }

        /// <summary>
        /// Encodes the given 32-bit integer value using variable-bytecount encoding and writes it to the given writer.
        /// </summary>
        public static void Encode7BitInt(int value, BinaryWriter writer)
        {
            uint v = (uint)value;
            while (v >= 0x80)
            {
                byte b = (byte)(v | 0x80);
                writer.Write(b);
                v >>= 7;
            }
            writer.Write((byte)v);
        }

        /// <summary>
        /// Decodes the given array of bytes to a 32-bit integer value using variable-bytecount decoding.
        /// </summary>
        public static int Decode7BitInt(byte[] bytes)
        {
            // Only the first encoded value is read, and later bytes are ignored. An empty array
            // throws EndOfStreamException.
            using (MemoryStream stream = new MemoryStream(bytes, false))
            {
                using (BinaryReader reader = new BinaryReader(stream))
                {
                    return Decode7BitInt(reader);
                }
            }
        }

        /// <summary>
        /// Decodes bytes from the given reader to a 32-bit integer value using variable-bytecount decoding.
        /// </summary>
        public static int Decode7BitInt(BinaryReader rdr)
        {
            // Reads until a byte without the high bit; a stream that ends first throws
            // EndOfStreamException. Negatives written by Encode7BitInt decode back to the same
            // value.
            int value = 0;
            int shft = 0;
            byte b;
            do
            {
                b = rdr.ReadByte();
                value |= (b & 0x7F) << shft;
                shft += 7;
            }
            while ((b & 0x80) != 0);
            return value;
        }

        /// <summary>
        /// Encodes the given 64-bit long integer value using variable-bytecount encoding.
        /// </summary>
        public static byte[] Encode7BitLong(long value)
        {
            List<byte> bytes = new List<byte>();
            // Same layout as the 32-bit form; a negative long takes ten bytes.
            ulong v = (ulong)value;
            while (v >= 0x80)
            {
                byte b = (byte)(v | 0x80);
                bytes.Add(b);
                v >>= 7;
            }
            bytes.Add((byte)v);
            return bytes.ToArray();
        }

        /// <summary>
        /// Encodes the given 64-bit long integer value using variable-bytecount encoding and writes it to the given writer.
        /// </summary>
        public static void Encode7BitLong(long value, BinaryWriter writer)
        {
            ulong v = (ulong)value;
            while (v >= 0x80)
            {
                byte b = (byte)(v | 0x80);
                writer.Write(b);
                v >>= 7;
            }
            writer.Write((byte)v);
        }

        /// <summary>
        /// Decodes the given array of bytes to a 64-bit long integer value using variable-bytecount decoding.
        /// </summary>
        public static long Decode7BitLong(byte[] bytes)
        {
            using (MemoryStream stream = new MemoryStream(bytes, false))
            {
                using (BinaryReader reader = new BinaryReader(stream))
                {
                    return Decode7BitLong(reader);
                }
            }
        }

        /// <summary>
        /// Decodes bytes from the given reader to a 64-bit long integer value using variable-bytecount decoding.
        /// </summary>
        public static long Decode7BitLong(BinaryReader rdr)
        {
            long value = 0;
            int shft = 0;
            byte b;
            do
            {
                b = rdr.ReadByte();
                // b is widened to long before shifting, because an int shift uses only the low 5
                // bits of shft and would wrap past bit 31.
                value |= ((long)b & 0x7F) << shft;
                shft += 7;
            }
            while ((b & 0x80) != 0);
            return value;
        }
    
        /// <summary>
        /// A price as its decimal value.
        /// </summary>
        public static void EncodePrice(Price price, BinaryWriter writer)
        {
            writer.Write(price.DecimalValue);
        }

        public static Price DecodePrice(BinaryReader reader)
        {
            return new Price(reader.ReadDecimal());
        }
}
}
