/*
 * Writes typed values to a stream in a chosen byte order, mirroring EndiannessBinaryReader.
 * Multi-byte values become BitConverter bytes, which EndiannessWrite reverses when the chosen
 * order differs from the machine's before they go to BaseStream. Strings are written either into a
 * fixed-size zero-padded field or behind a one-byte length prefix.
 */
using System;
using System.IO;
using System.Text;

namespace SensorMonitorTool.Modules
{
	/// <summary>
	/// 文字コードを指定できるバイナリライター
	/// </summary>
	public class EndiannessBinaryWriter : IDisposable
	{
		public Stream BaseStream { get; private set; }
		public EndianKind Endian { get; private set; }
		private EndianKind MachineEndian;

		public EndiannessBinaryWriter(Stream stream, EndianKind endian)
		{
			this.MachineEndian = BitConverter.IsLittleEndian ? EndianKind.Little : EndianKind.Big;
			this.BaseStream = stream;
			this.Endian = endian;
		}
		public void EndiannessWrite(byte[] buffer)
		{
			// Reverses the array in place, so a caller passing its own buffer sees it reversed
			// afterwards; the typed overloads pass fresh GetBytes arrays.
			if (this.MachineEndian != this.Endian)
			{
				Array.Reverse(buffer);
			}
			this.Write(buffer);
		}

		public void Close()
		{
			BaseStream.Close();
		}
		public void Write(byte[] buffer)
		{
			BaseStream.Write(buffer, 0, buffer.Length);
		}
		public void Write(byte[] buffer, int index, int count)
		{
			BaseStream.Write(buffer, index, count);
		}
		/// <summary>
		/// One byte, 1 or 0, never reordered.
		/// </summary>
		public void Write(bool value)
		{
			this.Write(BitConverter.GetBytes(value));
		}
		public void Write(byte value)
		{
			BaseStream.WriteByte(value);
		}
		public void Write(Single value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(Double value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(Int16 value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(Int32 value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(Int64 value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(UInt16 value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(UInt32 value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}
		public void Write(UInt64 value)
		{
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}

		public void Write(char value)
		{
			// Two bytes per char, so ReadChar reads it back in the same order.
			this.EndiannessWrite(BitConverter.GetBytes(value));
		}

		public void Write(char[] chars)
		{
			foreach (var ch in chars)
			{
				Write(ch);
			}
		}

		/// <summary>
		/// This writes a one-byte length prefix followed by the encoded bytes, which is the format
		/// read by ReadString(Encoding). Text over 255 bytes is cut to 255, so the prefix holds.
		/// </summary>
		public void Write(String s, Encoding enc)
		{
			int count = Math.Min(enc.GetByteCount(s), Byte.MaxValue);
			Write((Byte)count);
			Write(s, enc, count);
		}

		/// <summary>
		/// Always writes exactly count bytes: shorter text is zero-padded and longer text is cut.
		/// Example: "AB" in ASCII with count 4 writes 41 42 00 00.
		/// </summary>
		public void Write(String s, Encoding enc, int count)
		{
			byte[] buf = new byte[count];
			Array.Clear(buf, 0, count);

			byte[] txt = enc.GetBytes(s);
			int len = (txt.Length > buf.Length) ? buf.Length : txt.Length;

			Array.Copy(txt, 0, buf, 0, len);

			Write(buf);
		}

		~EndiannessBinaryWriter()
		{
			Dispose(false);
		}
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		/// <summary>
		/// Releases nothing; BaseStream stays open until Close.
		/// </summary>
		private void Dispose(bool disposing)
		{
		}
	}
}
