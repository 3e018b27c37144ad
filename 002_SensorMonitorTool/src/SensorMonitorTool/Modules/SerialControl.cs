/*
 * Sends command frames over a SerialComm port configured from ApplicationSetting and turns the
 * incoming chunks into CommandReceived events. Send writes the frame and starts a CommTimeout
 * timer. Each received chunk stops the timer and is appended to the pending Command; the timer
 * restarts while the frame is incomplete. A finished frame is raised as Received, or as
 * InvalidDataReceived when it overlapped another frame or parsing threw. A timer expiry discards
 * the partial frame and raises Timeout. Every event carries the arg given to the latest Send.
 */
using System;
using System.Linq;
using System.IO.Ports;
using System.Diagnostics;
using System.Threading;

using System.Windows.Forms;
using SensorMonitorTool.Models;
using System.Xml.Serialization;

namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// コマンド受信イベント
    /// </summary>
	public class SerialControlCommandReceivedEventArgs : EventArgs
	{
        /// <summary>
        /// 受信イベント種別
        /// </summary>
		public ReceiveEventType EventType { get; set; }
        /// <summary>
        /// コマンド
        /// </summary>
        public Command Command { get; set; }
        /// <summary>
        /// 特記事項
        /// </summary>
        public object Arg { get; set; }
        public SerialControlCommandReceivedEventArgs()
		{
		}
		public SerialControlCommandReceivedEventArgs(Command command, object arg)
		{
			this.EventType = ReceiveEventType.Received;
			this.Command = command;
			this.Arg = arg;
		}
	}

    /// <summary>
    /// シリアル通信管理クラス
    /// </summary>
	public class SerialControl
	{
		private SerialComm comm;	// SerialCommオブジェクト
		/// <summary>
		/// Only one arg is held, so a second Send before the reply arrives makes both replies
		/// report the second arg.
		/// </summary>
		private object arg;

		private System.Timers.Timer timeoutTimer;

        public bool IsConnected
		{
            get
            {
                return this.comm != null && this.comm.IsComOpen();
            }
		}

		public string PortName
		{
			get
			{
				return this.comm.PortName;
			}
			set
			{
				this.comm.PortName = value;
			}
		}
        private Command recvCmd = new Command();

        /// <summary>
        /// A public field that starts with an empty handler, so it can be raised without
        /// subscribers; the null checks below matter only if someone assigns null.
        /// </summary>
        public EventHandler<SerialControlCommandReceivedEventArgs> CommandReceived = (s, e) => { };

        /// <summary>
        /// コンストラクタ
        /// </summary>
		public SerialControl()
		{
			Init();
		}

        /// <summary>
        /// よく使う機能の初期化を行う
        /// </summary>
        public void Init()
        {
            // Settings are copied from ApplicationSetting.Object at this moment; later changes
            // take effect only after Init runs again.
            this.comm = new SerialComm();
            this.comm.PortName = ApplicationSetting.Object.PortName;
            this.comm.BaudRate = ApplicationSetting.Object.BaudRate;
            this.comm.comParity = ApplicationSetting.Object.Parity;
            this.comm.DataBits = ApplicationSetting.Object.DataBits;
            this.comm.comStopBits = ApplicationSetting.Object.StopBits;
            this.comm.HandShake = ApplicationSetting.Object.Handshake;
            this.comm.ReadTimeout = ApplicationSetting.Object.ReadTimeout;
            this.comm.WriteTimeout = ApplicationSetting.Object.WriteTimeout;

            this.comm.DataReceived += new EventHandler<SerialCommDataReceivedEventArgs>(comm_DataReceived);
        }

        /// <summary>
        /// アプリケーション設定を使用して通信
        /// </summary>
        /// <returns>接続状態</returns>
		public bool Connect()
		{
			if (!this.comm.IsComOpen())
			{
				this.comm.PortOpen();
			}
			return this.comm.IsComOpen();
		}
        /// <summary>
        /// 通信終了
        /// </summary>
        public void Disconnect()
        {
            if (this.comm.IsComOpen())
            {
                this.comm.PortClose();
            }
        }
        /// <summary>
        /// 指定コマンドを送信する
        /// </summary>
        /// <param name="cmd">送信コマンド</param>
        /// <returns>送信成功／失敗</returns>
        public bool Send(Command cmd)
        {
            return Send(cmd, null);
        }
        /// <summary>
        /// 指定コマンドを送信する
        /// </summary>
        /// <param name="cmd">送信コマンド</param>
        /// <param name="arg">送受信間でトレースしたい情報</param>
        /// <returns>送信成功／失敗</returns>
        public bool Send(Command cmd, object arg)
        {
            // arg is stored even when the port is closed and nothing is sent.
            this.arg = arg;
            bool ret = false;
            if (this.comm.IsComOpen())
            {
                var cmdbyte = cmd.ToBytes();
				System.Diagnostics.Trace.WriteLine(string.Format("Send:{0}", BitConverter.ToString(cmdbyte)));
				comm.Write(cmdbyte, 0, cmdbyte.Length);
				StartTimeoutTimer();
                ret = true;
            }
            return ret;
        }
        void comm_DataReceived(object sender, SerialCommDataReceivedEventArgs e)
        {
            // Stopped on every chunk and restarted below while the frame is incomplete, so each
            // chunk gets a fresh CommTimeout window.
            StopTimeoutTimer();
           	try
			{
				if (recvCmd.Append(e.Data))
				{
					if (this.CommandReceived != null)
					{
						if (recvCmd.IsEnabled)
						{
							var recv = recvCmd;	// イベントハンドラで処理中にバッファをクリアしないよう退避
							this.recvCmd = new Command();
							CommandReceived(this, new SerialControlCommandReceivedEventArgs(recv, this.arg));
						}
						else
						{
							System.Diagnostics.Trace.WriteLine("invalid command received");
							recvCmd.Clear();
							if (this.CommandReceived != null)
							{
								this.CommandReceived(this, new SerialControlCommandReceivedEventArgs() { EventType = ReceiveEventType.InvalidDataReceived, Arg = arg });
							}
						}
					}
				}
				else
				{
					StartTimeoutTimer();
				}
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				System.Diagnostics.Trace.WriteLine(BitConverter.ToString(e.Data));
				// Exceptions from Append, such as an empty chunk, drop the partial frame and are
				// reported as invalid data.
				recvCmd.Clear();
				if (this.CommandReceived != null)
				{
					this.CommandReceived(this, new SerialControlCommandReceivedEventArgs() { EventType = ReceiveEventType.InvalidDataReceived, Arg = arg });
				}
			}
        }
		private void StartTimeoutTimer()
		{
			if (timeoutTimer == null)
			{
				timeoutTimer = new System.Timers.Timer();
				// The interval is read only when the timer is first created, so a later
				// CommTimeout change does not reach it.
				timeoutTimer.Interval = ApplicationSetting.Object.CommTimeout;
				timeoutTimer.Elapsed += timeoutTimer_Elapsed;
			}
			timeoutTimer.Start();
		}
		private void StopTimeoutTimer()
		{
			if (timeoutTimer != null)
			{
				timeoutTimer.Stop();
			}
		}

		/// <summary>
		/// System.Timers.Timer raises this on a thread-pool thread, so CommandReceived handlers for
		/// Timeout run off the UI thread.
		/// </summary>
		void timeoutTimer_Elapsed(object sender, EventArgs e)
		{
			this.recvCmd.Clear();
			StopTimeoutTimer();
			this.CommandReceived(this, new SerialControlCommandReceivedEventArgs() { EventType = ReceiveEventType.Timeout, Arg = arg });
		}

	}
}
