/*
 * Wraps a System.IO.Ports.SerialPort. Public fields hold the port settings, and PortOpen copies
 * them into a newly created port. Bytes that arrive later are read in the port's receive handler
 * and republished as a byte array through the DataReceived event. Open, Read and Write errors are
 * traced and turned into return values, while BytesToRead and ReadByte let exceptions through. The
 * com field holds the one shared port; PortClose disposes it and sets it back to null.
 */
using System;
using System.IO.Ports;
using System.Diagnostics;

namespace SensorMonitorTool.Modules
{
    public class SerialCommDataReceivedEventArgs : EventArgs
    {
        public byte[] Data { get; set; }

        public SerialCommDataReceivedEventArgs(byte[] data)
        {
            this.Data = data;
        }
    }

    public class SerialComm
    {
        public const int LVM_FIRST = 0x1000;
        public const int LVM_SETEXTENDEDLISTVIEWSTYLE = LVM_FIRST + 54;
        public const int LVM_GETEXTENDEDLISTVIEWSTYLE = LVM_FIRST + 55;
        public const int LVS_EX_DOUBLEBUFFER = 0x00010000;

        #region 定数宣言
        public enum SizeKind
        {
            Fixed,          //固定
            Variable,       //可変
        };
        public enum BitPos
        {
            High,
            Low,
            None,
        };
        public const int MAX_BAUDRATE   =   230400;
        public const int MIN_BAUDRATE   =   8;
        public const int MAX_DATABIT    = 8;
        public const int MIN_DATABIT    = 5;
        public const int MAX_PACKETSIZE =   256;
        public const int MIN_PACKETSIZE =   1;
        public const int MAX_LOG        = 50000;
        #endregion

        private SerialPort com;

        /// <summary>
        /// Starts with an empty handler so raising it never meets a null delegate. Handlers run on
        /// the thread SerialPort uses for its DataReceived event, not on a UI thread.
        /// </summary>
        public event EventHandler<SerialCommDataReceivedEventArgs> DataReceived = new EventHandler<SerialCommDataReceivedEventArgs>((s, e) => { });

        

        #region 外部変数定義
        //ＣＯＭポート情報格納

        public string PortName;        //名称
        /// <summary>
        /// Only PortOpen reads these fields, so a change takes effect at the next open, not on a
        /// port that is already open.
        /// </summary>
        public int BaudRate;           //通信速度
        public Parity comParity;            //パリティビットの有無
        public int DataBits;           //データビット数
        public StopBits comStopBits;        //ストップビットのサイズ
        public Handshake HandShake;         //フロー制御方法
        public int ReadTimeout;        //受信タイムアウト
        public int WriteTimeout;


        #endregion

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public SerialComm()
        {
            this.com = null;
            this.PortName = "COM1";
            this.BaudRate = 9600;
            this.comParity = Parity.None;
            this.DataBits = 8;
            this.comStopBits = StopBits.One;
            this.HandShake = Handshake.None;
            this.ReadTimeout = 500;
            this.WriteTimeout = 500;
        }


        /// <summary>
        /// RS-232Cポートをオープンする
        /// </summary>
        /// <returns>結果(TRUE:成功 / FALSE:失敗)</returns>
        public bool PortOpen()
        {
            // Returns false on any exception during setup or Open. com may then still hold the
            // created but unopened port, which IsComOpen reports as closed.
            bool retc = false;

            // Closing first means a repeated PortOpen disposes the earlier port before creating
            // the next one.
            this.PortClose();

            try
            {
            
                com = new SerialPort();

   
                com.DataReceived += new SerialDataReceivedEventHandler(com_DataReceived);


                com.PortName = this.PortName;
                com.BaudRate = this.BaudRate;
                com.Parity = this.comParity;
                com.DataBits = this.DataBits;
                com.StopBits = this.comStopBits;
                com.Handshake = this.HandShake;
                com.ReadTimeout = this.ReadTimeout;
                com.WriteTimeout = this.WriteTimeout;

                com.Open();
                // Bytes already buffered when the port opens are read and thrown away, so
                // consumers see only data received after opening.
                int size = BytesToRead();
                if (size > 0)
                {
                    byte[] readBuf = new byte[size];
                    Read(readBuf, 0, size);
                }

                retc = true;
            }
            catch (Exception e)
            {
                Trace.WriteLine(String.Format("{0}:{1}",e.Message,e.StackTrace));
            }
            return retc;
        }

        /// <summary>
        /// RS-232Cポートをクローズする
        /// </summary>
        public void PortClose()
        {
            // Does nothing when there is no port, so PortOpen can call it unconditionally.
            if (this.com != null)
            {
                if (this.com.IsOpen)
                {
                    this.com.Close();
                }
                this.com.Dispose();
                this.com = null;
            }
        }

        public void Write(byte[] buf, int offset, int count)
        {
            try
            {
                // With no port, the NullReferenceException is caught and traced like any write
                // error. The caller gets no sign that the write failed.
                this.com.Write(buf, offset, count);
            }
            catch (Exception e)
            {
                Trace.WriteLine(String.Format("{0}:{1}", e.Message, e.StackTrace));
            }
        }

        public int Read(byte[] buf, int offset, int count)
        {
            int readSize = 0;
            try
            {
                // Returns the number of bytes actually read, which may be less than count. A read
                // timeout (ReadTimeout, 500 ms by default) gives 0 without tracing.
                readSize = this.com.Read(buf, offset, count);
            }
            catch (TimeoutException)
            {
            }
            catch (Exception e)
            {
                Trace.WriteLine(String.Format("{0}:{1}", e.Message, e.StackTrace));
            }
            return readSize;
        }

        public bool IsComOpen()
        {
            bool retc = false;
            if (com != null)
            {
                retc = com.IsOpen;
            }
            return retc;
        }

        /// <summary>
        /// Has no guard: it throws when the port is null or closed, and com_DataReceived catches
        /// that.
        /// </summary>
        public int BytesToRead()
        {
            return this.com.BytesToRead;
        }

        /// <summary>
        /// Also has no guard. SerialPort.ReadByte blocks for up to ReadTimeout and throws
        /// TimeoutException instead of returning 0.
        /// </summary>
        public int ReadByte()
        {
            return this.com.ReadByte();
        }


        private void com_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {

            // The size can be 0, in which case an empty array is still logged and forwarded. A port
            // that Disconnect closed meanwhile has nothing to read, and nothing is forwarded.
            int size;
            try
            {
                size = BytesToRead();
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("{0}:{1}", ex.Message, ex.StackTrace));
                return;
            }
            byte[] buf = new byte[size];
            Read(buf, 0, size);

            // Logs the bytes in hex, for example RECV:01-A2-FF.
            Trace.WriteLine(String.Format("RECV:{0}",BitConverter.ToString( buf)));
            
            // Each notification gets a newly allocated array, so a subscriber can keep the buffer.
            this.DataReceived(this, new SerialCommDataReceivedEventArgs(buf));

        }







    }
}
