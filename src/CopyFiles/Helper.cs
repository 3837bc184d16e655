/*
 * Supports byte-level lookups. memcmp from the C runtime backs a binary search over a stream of
 * fixed-size sorted records, an equality test, and a length-then-content ordering for byte arrays;
 * hex strings are also turned into byte arrays. The stream searched by BinarySearch must hold
 * records sorted in the same unsigned byte order memcmp uses, each record as long as the value
 * sought.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;
using System.Globalization;

namespace CopyFiles
{
    static class Helper
    {
        [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int memcmp(byte[] b1, byte[] b2, long count);

        /// <summary>
        /// Returns the zero-based record index of a match, or -1; with a stream shorter than one
        /// record, last is -1 and the loop never runs.
        /// </summary>
        public static int BinarySearch(Stream stream, byte[] value)
        {
            {
                long length = stream.Length;

                int recordSize;
                int last;
                int first;
                int middle;
                int comparison;
                long position;
                byte[] record;

                recordSize = value.Length;
                // Any trailing bytes shorter than one record are dropped. For example, a 100-byte
                // stream with 16-byte values gives 6 keys, and the last index is 5.
                last = (int)(length / recordSize) - 1;
                first = 0;
                record = new byte[recordSize];
                

                while (first <= last)
                {
                    middle = (first + last) / 2;
                    // The position is computed in long, so streams past 2 GB are read at the right
                    // record.
                    position = (long)middle * recordSize;

                    // Read from disk.
                    stream.Position = position;
                    stream.Read(record, 0, recordSize);

                    // memcmp compares unsigned bytes, so a negative result means the value sorts
                    // before this record and the upper half is dropped.
                    comparison = memcmp(value, record, recordSize);
                    if (comparison == 0)
                    {
                        return middle;
                    }
                    else if (comparison < 0)
                    {
                        last = middle - 1;
                    }
                    else
                    {
                        first = middle + 1;
                    }
                }

                return -1; // value not found.
            }
        }

        public static bool ByteArrayCompare(byte[] b1, byte[] b2)
        {
            // Lengths are checked first, so memcmp never reads past the shorter array.
            return b1.Length == b2.Length && memcmp(b1, b2, b1.Length) == 0;
        }

        public class ByteArrayComparer : IComparer<byte[]>
        {
            public static ByteArrayComparer Singleton = new ByteArrayComparer();
            public int Compare(byte[] x, byte[] y)
            {
                return DefaultCompare(x, y);
            }

            public static int DefaultCompare(byte[] x, byte[] y)
            {
                // Shorter arrays sort first whatever their contents, so {0xFF} comes before {0x00,
                // 0x00}; equal lengths fall back to bytewise order.
                if (x.Length > y.Length)
                {
                    return 1;
                }
                else if (x.Length < y.Length)
                {
                    return -1;
                }
                else
                    return memcmp(x, y, x.Length);
            }
        }

        /// <summary>
        /// Each pair of characters becomes one byte, so "0AFF" gives {0x0A, 0xFF}; an empty string
        /// gives an empty array, and a non-hex pair makes byte.Parse throw.
        /// </summary>
        public static byte[] ConvertHexStringToByteArray(string hexString)
        {
            int NumberChars = hexString.Length;
            if (NumberChars % 2 != 0)
            {
                throw new ArgumentException("Hex string must have an even number of digits");
            }

            int numberOfBytes = NumberChars / 2;
            byte[] bytes = new byte[numberOfBytes];
            for (int i = 0, j = 0; i != numberOfBytes; j += 2)
            {

                string sToParse = hexString.Substring(j, 2);
                bytes[i] = byte.Parse(sToParse, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                i++;
            }
            return bytes;
        }
    }
}
