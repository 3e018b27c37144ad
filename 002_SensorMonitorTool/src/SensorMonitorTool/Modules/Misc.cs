using System;
using System.Text;
using System.Globalization;

namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// Miscellaneous
    /// </summary>
    public static class Misc
    {
        /// <summary>
        /// Conversion of Byte to ASCII
        /// </summary>
        /// <param name="b"></param>
        /// <returns></returns>
        public static byte[] ByteToAscii(byte b)
        {
            return Encoding.ASCII.GetBytes(String.Format("{0:X2}", b));
        }

        /// <summary>
        /// Conversion of a byte array to ASCII
        /// </summary>
        /// <param name="bs"></param>
        /// <returns></returns>
        public static byte[] BytesToAscii(byte[] bs)
        {
            return Encoding.ASCII.GetBytes(BitConverter.ToString(bs).Replace("-", String.Empty));
        }

        /// <summary>
        /// Conversion from ASCII to the byte array
        /// </summary>
        /// <param name="bs"></param>
        /// <returns></returns>
        public static byte[] AsciiToBytes(byte[] bs)
        {
            string str = Encoding.ASCII.GetString(bs);
            byte[] bytes = new byte[str.Length / 2];
            int index = 0;

            for (int i = 0; i + 1 < str.Length; i += 2)
            {
                byte b;
                if (byte.TryParse(str.Substring(i, 2), NumberStyles.AllowHexSpecifier, null, out b))
                {
                    bytes[index++] = b;
                }
            }
            return bytes;
        }

        /// <summary>
        /// Conversion of the ASCII code to byte
        /// </summary>
        /// <param name="bs"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        public static byte AsciiToByte(byte[] bs, int index)
        {
            string str = Encoding.ASCII.GetString(bs);
            byte ret = 0;
            byte.TryParse(str.Substring(index, 2), NumberStyles.AllowHexSpecifier, null, out ret);

            return ret;
        }
    }
}
