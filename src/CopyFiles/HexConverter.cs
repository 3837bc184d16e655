using System;
using System.Security.Cryptography;
using TaldetorDiscovery;

namespace CopyFiles
{
    /// <summary>
    /// Turns the text of the MD5 list into byte keys for lookup.
    /// </summary>
    public partial class HexConverter
    {
        /// <summary>
        /// Convert valid hexadecimal string to byte array.
        /// </summary>
        /// <param name="hexadecimalString">hexadecimal string</param>
        /// <returns>decoded byte array</returns>
        public static byte[] Convert(string hexadecimalString)
        {

            return Helper.ConvertHexStringToByteArray(hexadecimalString);
        }
    }
} 
