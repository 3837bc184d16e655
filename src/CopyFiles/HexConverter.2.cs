using System;
using System.Linq;

namespace CopyFiles
{
    /// <summary>
    /// Thin wrapper over Helper.ConvertHexStringToByteArray, so it has the same even-length and
    /// digit rules.
    /// </summary>
    public class HexConverter
    {
        static public byte[] Convert(string from)
        {
            return Helper.ConvertHexStringToByteArray(from);
        }

        public object StringToField(string from)
        {
            return Helper.ConvertHexStringToByteArray(from);
        }
    }
}
