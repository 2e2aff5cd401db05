using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.IO;


using System.Windows;


namespace DrariRix.Models
{
    /// <summary>
    /// Table-driven CRC-32 using the reflected polynomial 0xEDB88320. The checksum starts at
    /// 0xFFFFFFFF and is inverted at the end, so the standard input "123456789" gives 0xCBF43926.
    /// </summary>
    class CRC32Util
    {
        protected uint[] tableCRC32_;

        public CRC32Util()
        {
            // Builds the lookup table once for each instance. Each of the 256 entries is its byte
            // value shifted through 8 rounds of the polynomial.
            tableCRC32_ = new uint[256];

            const uint poly = 0xedb88320;
            uint temp;

            for (int i = 0; i < 256; i++)
            {
                temp = (uint)i;
                for (int j = 8; j > 0; j--)
                {
                    if ((temp & 1) == 1)
                        temp = (temp >> 1) ^ poly;
                    else
                        temp >>= 1;
                }
                tableCRC32_[i] = temp;
            }

        }

        /// <summary>
        /// Reads the stream from its current position to the end, so the checksum covers only the
        /// unread bytes and leaves the stream at its end. An empty stream returns 0.
        /// </summary>
        public long getCRC32(BufferedStream _obj_buff_stream)
        {
            int lbyteDataOfFile = 0;
            uint lcrc32Checksum = 0xFFFFFFFF; // CRC-32 initial value, we need to invert at the end

            // read the individual byte from data file
            while ((lbyteDataOfFile = _obj_buff_stream.ReadByte()) != -1)
            {
                // calculate the CRC-32 for the individual byte
                CalcCrc32((byte)lbyteDataOfFile, ref lcrc32Checksum);
            }
            // The uint is widened to long, so the result is always in the range 0 to 4294967295
            // and is never negative.
            return (lcrc32Checksum = ~lcrc32Checksum); // must invert
        }

        /// <summary>
        /// Casting each char to byte keeps only its low 8 bits. Characters above U+00FF therefore
        /// collide with other values, and the result matches the byte overload only for Latin-1
        /// text. A null string throws.
        /// </summary>
        public long getCRC32(string _str_buff)
        {
            uint lcrc32Checksum = 0xFFFFFFFF; // CRC-32 initial value, we need to invert at the end

            for (int l_inx_buff = 0; l_inx_buff < _str_buff.Length; l_inx_buff++)
            {
                CalcCrc32((byte)_str_buff[l_inx_buff], ref lcrc32Checksum);
            }

            return (lcrc32Checksum = ~lcrc32Checksum); // must invert
        }

        /// <summary>
        /// A null buffer throws, and an empty one returns 0.
        /// </summary>
        public long getCRC32(byte[] _buffer)
        {
            uint lcrc32Checksum = 0xFFFFFFFF; // CRC-32 initial value, we need to invert at the end

            for (int l_inx_byte = 0; l_inx_byte < _buffer.Length; l_inx_byte++)
            {
                CalcCrc32(_buffer[l_inx_byte], ref lcrc32Checksum);
            }

            return (lcrc32Checksum = ~lcrc32Checksum); // must invert
        }

        private void CalcCrc32(byte _byte_buff, ref uint _crc32_value)
        {
            // XORs the low byte of the running value with the input byte to pick a table entry,
            // then folds that entry into the value shifted right by 8.
            _crc32_value = (_crc32_value >> 8) ^ tableCRC32_[_byte_buff ^ (_crc32_value & 0xff)];
        }
    }
}
