using System;
using System.Text;

namespace Welvitia.Core.Tools
{
    /// <summary>
    /// CRC-8 with polynomial 0x07, table-driven, starting from 0.
    /// </summary>
    public static class CRC8
    {
        private const byte POLY = 0x07;
        private static ushort[] table;

        static CRC8()
        {
            table = new ushort[256];

            for (int i = 0; i < 256; i++)
            {
                int current = i;
                // Shifts the byte left eight times and XORs in the polynomial whenever the top bit
                // was set before the shift.
                for (int ii = 0; ii < 8; ii++)
                    if ((current & 0x80) != 0)
                        current = (current << 1) ^ POLY;
                    else
                        current <<= 1;

                // The cast to byte drops the bits shifted past bit 7, so every entry stays within
                // 0 to 255 even though the array is ushort.
                table[i] = (byte) current;
            }
        }

        /// <summary>
        /// Calculates CRC8 checksum for specified string
        /// </summary>
        /// <param name="value">String to calculate checksum for</param>
        /// <returns>CRC8 checksum of string</returns>
        public static ushort Calculate(string value)
        {
            // The text is hashed as UTF-8, so any character outside ASCII adds several bytes.
            return ComputeChecksum(
            System.Text.Encoding.UTF8.GetBytes(value)
            );
        }

        /// <summary>
        /// Calculates CRC8 checksum for specified byte array segment
        /// </summary>
        /// <param name="bytes">Byte array to calculate checksum for</param>
        /// <returns>CRC8 checksum of byte array</returns>
        private static ushort ComputeChecksum(params byte[] bytes)
        {
            ushort crc = 0;
            if (bytes != null && bytes.Length > 0)
            {
                foreach (byte b in bytes)
                    crc = table[(crc ^ b) & 0xFF];
            }

            // The result is always between 0 and 255; empty input gives 0.
            return (ushort)(crc & 0xFF);
        }

    }
}
