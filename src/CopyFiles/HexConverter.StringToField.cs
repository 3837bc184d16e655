/*
 * Turns a hex string into its bytes through Helper, returning them as an object.
 */
using System;
using System.Linq;

namespace CopyFiles
{
    public partial class HexConverter
    {
        public object StringToField(string from)
        {
            return Helper.ConvertHexStringToByteArray(from);
        }
    }
}
