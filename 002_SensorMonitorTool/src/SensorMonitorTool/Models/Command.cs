/*
 * Models one serial exchange with the sensor: subclasses build fixed request frames through
 * ToBytes, and a plain Command collects a reply. Append takes the reply in chunks and puts the
 * bytes between the STX and ETX markers into a body buffer. Once ETX arrives, it converts the body
 * with Misc.AsciiToBytes into Data. SumCheck and GetResponse then inspect Data, and GetReader
 * reads its fields big-endian from wherever GetResponse left the position.
 */
using System;
using System.IO;
using System.Linq;

using SensorMonitorTool.Modules;
using System.Diagnostics;

namespace SensorMonitorTool.Models
{
    /// <summary>
    /// シリアル通信で送受信するコマンドを表す
    /// </summary>
    public class Command
    {
        protected const byte STX = 0x02;
        protected const byte ETX = 0x03;
        /// <summary>
        /// データの開始オフセット位置
        /// </summary>
        public const int DATA_OFFSET = 1;	// STXオフセットと同じだが、中身は全然違うので別名宣言
		/// <summary>
		/// Cleared by Append when a frame starts while earlier bytes are still buffered; Clear sets
		/// it back to true.
		/// </summary>
		private bool isEnabled = true;

        private bool stx;
        private bool etx;
        /// <summary>
        /// データ受信終了チェック
        /// </summary>
        public bool IsEnabled
        {
            // True only after both markers have been seen and no STX arrived over a buffered body,
            // so a partial or overlapped frame reads as not enabled.
            get { return this.stx && this.etx && this.isEnabled; }
            set { this.isEnabled = value; }
        }

        /// <summary>
        /// tmp keeps the raw frame body across chunks; Data receives the converted bytes only once
        /// the whole frame is in.
        /// </summary>
        private MemoryStream tmp = new MemoryStream();
        private MemoryStream data = new MemoryStream();
        /// <summary>
        /// 送受信データ
        /// </summary>
        public MemoryStream Data { get { return this.data; } }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public Command()
        { }

        /// <summary>
        /// byte配列に変換
        /// </summary>
        /// <returns>変換一覧</returns>
        public virtual byte[] ToBytes()
        {
            return null;
        }

        /// <summary>
        /// 受信データ退避領域をクリア
        /// </summary>
        public void Clear()
        {
            this.isEnabled = true;
            this.stx = false;
            this.etx = false;
            this.Data.SetLength(0);
            this.tmp.SetLength(0);
        }
        /// <summary>
        /// 受信追加処理
        /// </summary>
        /// <param name="buf">読み込みバッファ</param>
        /// <returns>すべて受け取ったか？</returns>
        public bool Append(byte[] buf)
        {
            var src = 0;
            var cnt = buf.Length;
            bool done = false;
            // Example: chunks 02 31 32 and 33 03 put 31 32 into tmp, then 33, and only the second
            // call returns true. An empty buf throws here, and a chunk that is just STX adds
            // nothing but the flag.
            if (buf[0] == STX)
            {
                if (this.tmp.Length > 0)
                {
                    this.IsEnabled = false;
                }
                this.stx = true;
                src = 1;
                cnt--;
            }
            if (buf.Last() == ETX)
            {
                this.etx = true;
                cnt--;
                done = true;
            }
            this.tmp.Write(buf, src, cnt);

            // Data is written at its current position without being reset, so the caller must
            // Clear or use a new Command before the next frame.
            if (done)
            {
                var dat = Misc.AsciiToBytes(tmp.ToArray());
                this.Data.Write(dat, 0, dat.Length);
                return true;
            }
            return false;
        }

        /// <summary>
        /// データシートのSUMチェック方式に基づいたチェック
        /// 
        /// 種別部を含む受信データに対して、全てのバイトをXOR演算(* 2進数表記)して
        /// 最終的に残ったデータが0であるかを照合
        /// </summary>
        /// <returns>チェック結果</returns>
        public bool SumCheck()
        {
            // XORs every byte of Data, so a frame whose bytes cancel out passes: 0x10 ^ 0x13 =
            // 0x03, then 0x03 ^ 0x03 = 0. Empty Data also yields 0 and passes.
            int crcsum = 0;
            var buf = this.Data.ToArray();
            foreach (var dt in buf)
            {
                crcsum ^= dt;
            }
            return crcsum == 0;
        }

		/// <summary>
		/// 受信データの格納先を解析して格納先種別部を判別し、応答種別を返す
		/// </summary>
		/// <returns>応答種別</returns>
		public ResponseType GetResponse()
		{
			ResponseType type;
			try
			{
				// Rewinds because Append leaves Data positioned at its end; after the read, the
				// position sits at 1, just past the type byte.
				Data.Position = 0;
				var dat = Data.ReadByte();
				// Enum.Parse accepts any numeric string, even one with no named member, so an
				// unknown first byte, or the -1 that ReadByte yields for empty Data, is a parse error.
				type = (ResponseType)Enum.Parse(typeof(ResponseType), dat.ToString());
				if (!Enum.IsDefined(typeof(ResponseType), type))
				{
					type = ResponseType.ParseError;
				}
			}
			catch (Exception ex)
			{
				Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				type = ResponseType.ParseError;
			}
			return type;
		}

		/// <summary>
		/// EndiannessBinaryReaderを作成する
		/// </summary>
		/// <returns></returns>
		public EndiannessBinaryReader GetReader()
        {
            // The reader shares Data and its position, so calling GetResponse first makes reads
            // start after the type byte.
            return new EndiannessBinaryReader(this.Data, EndianKind.Big);
        }
    }

	/// <summary>
	/// FC
	/// </summary>
	public class FCCommand : Command
	{
		public FCCommand()
		{
		}
		/// <summary>
		/// Sent as a single bare byte, with no STX or ETX around it.
		/// </summary>
		public override byte[] ToBytes()
		{
			return new byte[] { 0xFC };
		}
	}

    public class CommEnableCommand : Command
    {
		public const int REPLY_LENGTH = -1;
		public CommEnableCommand() { }
        public override byte[] ToBytes()
        {
            // The four 0x46 bytes between STX and ETX are the same start pattern that
            // IOLinkUSBIF.SetTransparentMode configures, as 70 each.
            return new byte[] { STX, 0x46, 0x46, 0x46, 0x46, ETX };
        }

	}

	/// <summary>
	/// VRmin取得
	/// </summary>
	public class GetVRminCommand : Command
	{
		public const int REPLY_LENGTH = 6;
		public GetVRminCommand() { }
		public override byte[] ToBytes()
		{
			return new byte[] { STX, 0x31, 0x30, 0x31, 0x33, 0x30, 0x33, ETX };
		}
	}

	/// <summary>
	/// VRmax取得
	/// </summary>
	public class GetVRmaxCommand : Command
	{
		public const int REPLY_LENGTH = 6;
		public GetVRmaxCommand() { }
		public override byte[] ToBytes()
		{
			return new byte[] { STX, 0x31, 0x30, 0x31, 0x34, 0x30, 0x34, ETX };
		}
	}

	/// <summary>
	/// 基準値取得
	/// </summary>
	public class GetBasePhotolepsyCommand : Command
	{
		public const int REPLY_LENGTH = 6;
		public GetBasePhotolepsyCommand() { }
		public override byte[] ToBytes()
		{
			return new byte[] { STX, 0x31, 0x30, 0x30, 0x43, 0x31, 0x43, ETX };
		}
	}

	/// <summary>
	/// 光瞬目取得
	/// </summary>
	public class GetPhotolepsyCommand : Command
	{
		public const int REPLY_LENGTH = 6;
		public GetPhotolepsyCommand() { }
		public override byte[] ToBytes()
		{
			return new byte[] { STX, 0x30, 0x31, 0x30, 0x31, ETX };
		}
	}

	/// <summary>
	/// VR値取得
	/// </summary>
	public class GetVRValueCommand : Command
	{
		public const int REPLY_LENGTH = 4;
		public GetVRValueCommand() { }
		public override byte[] ToBytes()
		{
			return new byte[] { STX, 0x30, 0x33, 0x30, 0x33, ETX };
		}
	}
}
