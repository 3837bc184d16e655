/*
 * Converts a hex string to a uint by reading the first four bytes of its byte-array form with
 * BitConverter, in machine byte order.
 */
using System;
using System.Linq;
using System.Windows.Forms;
namespace CopyFiles
{
    public class HexUIntConverter
    {
        public static uint Convert(string from)
        {
            return BitConverter.ToUInt32(Helper.ConvertHexStringToByteArray(from), 0);
        }

        public object StringToField(string from)
        {
            return BitConverter.ToUInt32(Helper.ConvertHexStringToByteArray(from), 0);
        }
    }
}
