/*
 * Reads typed values from a stream in a chosen byte order. Multi-byte reads take their bytes
 * through EndiannessReadBytes, which reverses them when the chosen order differs from the
 * machine's, and then decode them with BitConverter. Reads other than Peek go through Read, which
 * throws instead of reading past the end of the stream.
 */
using System;
using System.IO;
using System.Text;

namespace SensorMonitorTool.Modules
{
	/// <summary>
	/// 文字コードを指定できるバイナリリーダー
	/// </summary>
	public class EndiannessBinaryReader : IDisposable
	{
		public Stream BaseStream { get; private set; }
		public EndianKind Endian { get; private set; }
		private EndianKind MachineEndian;

		public EndiannessBinaryReader(Stream stream, EndianKind endian)
		{
			this.MachineEndian = BitConverter.IsLittleEndian ? EndianKind.Little : EndianKind.Big;
			this.BaseStream = stream;
			this.Endian = endian;
		}
		public byte[] EndiannessReadBytes(int count)
		{
			var dat = this.ReadBytes(count);
			// Example: with Endian Big on a little-endian machine, the stream bytes 00 01 become
			// 01 00, which ReadUInt16 decodes as 1.
			if (this.MachineEndian != this.Endian)
			{
				Array.Reverse(dat);
			}
			return dat;
		}

		public void Close()
		{
			BaseStream.Close();
		}
		public long Seek(long offset, SeekOrigin origin)
		{
			return BaseStream.Seek(offset, origin);
		}

		public int Peek(byte[] buffer, int index, int count)
		{
			// Reads and then seeks back by the count read, so the position is unchanged; asking
			// for more bytes than remain throws before anything is read.
			int size = (int)(BaseStream.Length - BaseStream.Position);
			if (count > size)
			{
				throw new ArgumentOutOfRangeException();
			}
			size = BaseStream.Read(buffer, index, count);
			BaseStream.Seek(-size, SeekOrigin.Current);
			return size;
		}

		public int Read(byte[] buffer, int index, int count)
		{
			int size = (int)(BaseStream.Length - BaseStream.Position);
			if (count > size)
			{
				throw new ArgumentOutOfRangeException();
			}
			return BaseStream.Read(buffer, index, count);
		}
		public byte[] ReadBytes(int count)
		{
			byte[] dat = new byte[count];
			this.Read(dat, 0, count);
			return dat;
		}
		public bool ReadBoolean()
		{
			return BitConverter.ToBoolean(this.ReadBytes(1), 0);
		}
		public byte ReadByte()
		{
			return this.ReadBytes(1)[0];
		}
		public Single ReadSingle()
		{
			return BitConverter.ToSingle(this.EndiannessReadBytes(4), 0);
		}
		public Double ReadDouble()
		{
			return BitConverter.ToDouble(this.EndiannessReadBytes(8), 0);
		}
		public Int16 ReadInt16()
		{
			return BitConverter.ToInt16(this.EndiannessReadBytes(2), 0);
		}
		public Int32 ReadInt32()
		{
			return BitConverter.ToInt32(this.EndiannessReadBytes(4), 0);
		}
		public Int64 ReadInt64()
		{
			return BitConverter.ToInt64(this.EndiannessReadBytes(8), 0);
		}
		public UInt16 ReadUInt16()
		{
			return BitConverter.ToUInt16(this.EndiannessReadBytes(2), 0);
		}
		public UInt32 ReadUInt32()
		{
			return BitConverter.ToUInt32(this.EndiannessReadBytes(4), 0);
		}
		public UInt64 ReadUInt64()
		{
			return BitConverter.ToUInt64(this.EndiannessReadBytes(8), 0);
		}

		public char ReadChar()
		{
			// Two bytes decoded as one UTF-16 code unit, in the Endian order.
			return BitConverter.ToChar(this.EndiannessReadBytes(2), 0);
		}
		public char[] ReadChars(int count)
		{
			char[] dat = new char[count];
			for (int i = 0; i < count; i++)
			{
				dat[i] = ReadChar();
			}
			return dat;
		}

		public string ReadString(Encoding enc, int count)
		{
			// Trim strips NUL characters from both ends, which removes the zero padding written by
			// EndiannessBinaryWriter.Write(String, Encoding, int).
			return enc.GetString(this.ReadBytes(count)).Trim(new char[] { '\0' });
		}
		public string ReadString(Encoding enc)
		{
			// One length byte, 0 to 255, precedes the text.
			int count = this.ReadByte();
			return this.ReadString(enc, count);
		}

		~EndiannessBinaryReader()
		{
			Dispose(false);
		}
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		/// <summary>
		/// Releases nothing: BaseStream stays open after Dispose and is closed only by Close.
		/// </summary>
		private void Dispose(bool disposing)
		{
		}
	}

}
