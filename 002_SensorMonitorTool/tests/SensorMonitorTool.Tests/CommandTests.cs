/*
 * Checks how Command reads hand-built replies, given to Append in one chunk or several, and then
 * checks each decoded frame's validity, check byte, reply type and values. Append returns false
 * while a frame is still open and true when its ETX arrives, even for a frame that turns out
 * invalid.
 */
using System.IO;
using System.Linq;
using System.Text;
using SensorMonitorTool.Models;
using SensorMonitorTool.Modules;
using Xunit;

namespace SensorMonitorTool.Tests
{
    /// <summary>
    /// Reply frames as Sensor reads them: STX, ASCII hex, ETX; a type byte, the value and a check
    /// byte that makes the XOR of all bytes 0.
    /// </summary>
    public class CommandTests
    {
        /// <summary>
        /// Gives the ASCII bytes of the hex text that sits between STX and ETX.
        /// </summary>
        private static byte[] Ascii(string text)
        {
            return Encoding.ASCII.GetBytes(text);
        }

        [Fact]
        public void ReplySplitOverChunksIsGatheredAndDecoded()
        {
            // VRmin reply: type 0x60, UInt32 300 (0x0000012C), check byte 0x4D.
            var cmd = new Command();
            // The frame is split mid-value, and the first two chunks carry no ETX, so Append keeps
            // gathering and returns false.
            Assert.False(cmd.Append(new byte[] { 0x02 }.Concat(Ascii("6000")).ToArray()));
            Assert.False(cmd.Append(Ascii("00012C")));
            Assert.True(cmd.Append(Ascii("4D").Concat(new byte[] { 0x03 }).ToArray()));

            Assert.True(cmd.IsEnabled);
            Assert.Equal(GetVRminCommand.REPLY_LENGTH, cmd.Data.Length);
            Assert.True(cmd.SumCheck());
            Assert.Equal(ResponseType.Type60, cmd.GetResponse());

            // Position 0 holds the type byte, so the value starts at 1; 0x0000012C, read high byte
            // first, is 300.
            var reader = cmd.GetReader();
            reader.Seek(1, SeekOrigin.Begin);
            Assert.Equal(300u, reader.ReadUInt32());
        }

        [Fact]
        public void LightLevelReplyReadsTwoFlagsAndBigEndianLevel()
        {
            // Type 0xF4, light received, not stable, UInt16 0x0102, check byte 0xF6.
            var cmd = new Command();
            // The XOR of 0xF4, 0x01, 0x00, 0x01, 0x02 and 0xF6 is 0, so the check passes.
            Assert.True(cmd.Append(new byte[] { 0x02 }.Concat(Ascii("F401000102F6")).Concat(new byte[] { 0x03 }).ToArray()));
            Assert.True(cmd.SumCheck());
            Assert.Equal(ResponseType.TypeF4, cmd.GetResponse());

            var reader = cmd.GetReader();
            reader.Seek(1, SeekOrigin.Begin);
            Assert.True(reader.ReadBoolean());
            Assert.False(reader.ReadBoolean());
            Assert.Equal((ushort)0x0102, reader.ReadUInt16());
        }

        [Fact]
        public void CorruptedReplyFailsSumCheck()
        {
            var cmd = new Command();
            // No byte balances the XOR here: 0x60, 0x00, 0x00, 0x01 and 0x30 come to 0x51.
            cmd.Append(new byte[] { 0x02 }.Concat(Ascii("6000000130")).Concat(new byte[] { 0x03 }).ToArray());
            Assert.False(cmd.SumCheck());
        }

        [Fact]
        public void SecondStxBeforeEtxMarksFrameInvalid()
        {
            var cmd = new Command();
            cmd.Append(new byte[] { 0x02 }.Concat(Ascii("6000")).ToArray());
            // A second STX arrives before any ETX; Append still reports a finished frame at the
            // ETX, but the frame is marked not enabled.
            Assert.True(cmd.Append(new byte[] { 0x02 }.Concat(Ascii("6000")).Concat(new byte[] { 0x03 }).ToArray()));
            Assert.False(cmd.IsEnabled);
        }
    }
}
