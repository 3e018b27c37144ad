/*
 * Drives one sensor over a serial link and turns its replies into measurement records.
 * MonitorStart connects and then runs a chain of request and reply steps: CommEnable, VR minimum,
 * VR maximum and the base light value. Each step sends the next one from its success callback, and
 * the last step starts a timer. Timer ticks queue at most one empty MonitorData; a send thread
 * takes it and fills it from a Photolepsy reply and then a VRValue reply, and only the VRValue
 * reply allows the next request. A second thread drains the filled records, derives the threshold
 * and percentage values, stores them, raises DataReceived and feeds the logging buffers and
 * stability windows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using System.IO;
using System.ComponentModel;
using System.Timers;
using System.Diagnostics;
using SensorMonitorTool.Modules;

namespace SensorMonitorTool.Models
{
    /// <summary>
    /// State here is shared by the timer callback, the send thread, the processing thread and the
    /// serial reply callbacks. Only the send queue, the received list and the current logging
    /// buffer are locked, each through its collection's SyncRoot.
    /// </summary>
    public class Sensor : INotifyPropertyChanged, IDisposable
    {
        #region Constants

        /// <summary>
        /// Number of logging buffers used in turn. Each LoggingStart moves to the next slot and
        /// clears it, so the data of the two previous runs stays readable until its slot comes
        /// round again.
        /// </summary>
        public const int LOGGING_BUFFER_COUNT = 3;

        #endregion Constants

        #region Fields

        /// <summary>
        /// シリアル通信コントロール
        /// </summary>
        private SerialControl sctl;
        
        /// <summary>
        /// 光電粘膜 測定用のタイマ
        /// </summary>
        private System.Timers.Timer monitorTimer;

        /// <summary>
        /// 測定停止フラグ
        /// </summary>
        private bool monitorStop;

        /// <summary>
        /// リトライ回数
        /// </summary>
        private int retryCount;

        // シリアル通信送信用のコマンド送信処理フィールド
        /// <summary>
        /// シリアル通信送信用のスレッド
        /// </summary>
        private Thread sendCommandThread;
        
        /// <summary>
        /// シリアル通信送信用のコマンド同期用のキュー
        /// </summary>
        private Queue<MonitorData> sendQueue = new Queue<MonitorData>();
        
        /// <summary>
        /// シリアル通信送信可フラグ
        /// </summary>
        private bool sendEnable = true;
        
        /// <summary>
        /// シリアル通信送信処理実行フラグ
        /// </summary>
        private bool cmdSending;

        // センサーログ処理フィールド
        /// <summary>
        /// センサーログ処理のスレッド
        /// </summary>
        private Thread processDataThread;
        
        /// <summary>
        /// センサーログ用のコマンド同期用のキュー
        /// </summary>
        private List<MonitorData> commData = new List<MonitorData>();
        
        /// <summary>
        /// センサーログ処理実行フラグ
        /// </summary>
        private bool dataProcessing;

        // センサー接続フィールド
        /// <summary>
        /// センサー接続の有無
        /// </summary>
        private bool isConnected;

        /// <summary>
        /// 光受光の有無
        /// </summary>
        private bool isLightReceiving;

        /// <summary>
        /// 安定している
        /// </summary>
        private bool isStability;
        
        /// <summary>
        /// 測定データ
        /// </summary>
        private List<MonitorData> monitorData = new List<MonitorData>();

        /// <summary>
        /// 光軸からのしきい値
        /// </summary>
        private int threshold;

        /// <summary>
        /// 測定開始時刻
        /// </summary>
        private DateTime startDateTime;

        /// <summary>
        /// 測定データ有効フラグ
        /// </summary>
        private bool isEnabled;

        // 安定度判定処理フィールド
        /// <summary>
        /// 安定度判定フラグ
        /// </summary>
        private bool isPersistence;
        
        /// <summary>
        /// 安定度判定用の測定データ
        /// </summary>
        private List<MonitorData> persistenceData = new List<MonitorData>();

        /// <summary>
        /// 安定度判定用の瞬き持続時間
        /// </summary>
        private double persistenceTime;

        /// <summary>
        /// 安定度判定測定データの開始インデックス
        /// </summary>
        private int persistenceStartIndex;

        /// <summary>
        /// 安定度[%]
        /// </summary>
        private double stabilityValue;

        // センサーログ出力フィールド
        /// <summary>
        /// センサーログ出力フラグ
        /// </summary>
        private bool isLogging;
        
        /// <summary>
        /// センサーログ出力データ
        /// </summary>
        private List<MonitorData>[] loggingBuffer;

        /// <summary>
        /// 現在の出力データインデックス
        /// </summary>
        private int currentBufferIndex;

        /// <summary>
        /// 現在のセンサーログ出力データ
        /// </summary>
        private List<MonitorData> currentBuffer;

        #endregion Fields

        #region Properties

        /// <summary>
        /// センサーが接続されているかどうかを取得します。
        /// </summary>
        public bool IsConnected
        {
            get { return isConnected; }
            // Each setter in this region raises PropertyChanged even when the value is unchanged.
            // Some are set from serial callbacks or the processing thread, so listeners may be
            // notified on those threads.
            set { isConnected = value; OnPropertyChanged("IsConnected"); }
        }

        /// <summary>
        /// VR値の最小値を取得、設定します。
        /// センサーから取得した値が格納されます。
        /// C#側では取得までしか行いません。
        /// </summary>
        public double VRMin { get; set; }

        /// <summary>
        /// VR値の最大値を取得、設定します。
        /// センサーから取得した値が格納されます。
        /// C#側では取得までしか行いません。
        /// </summary>
        public double VRMax { get; set; }

        /// <summary>
        /// 光電粘膜の受光量の基準値を取得、設定します。
        /// センサーから取得した値が格納されます。
        /// C#側では取得までしか行いません。
        /// </summary>
        public double BasePhotolepsy { get; set; }

        /// <summary>
        /// 光の受光を検知しているかどうかを取得します。
        /// </summary>
        public bool IsLightReceiving
        {
            get { return isLightReceiving; }
            // Set from the first byte after DATA_OFFSET in each Photolepsy reply, and reset to
            // false by Disconnect.
            set { isLightReceiving = value; OnPropertyChanged("IsLightReceiving"); }
        }

        /// <summary>
        /// 測定状態が安定しているかどうかを取得します。
        /// true の場合安定している状態、
        /// false の場合安定していない状態を表します。
        /// </summary>
        public bool IsStability
        {
            get { return isStability; }
            // Set from the second byte of each Photolepsy reply as the sensor reports it. It is
            // separate from StabilityValue, which this class computes itself.
            set { isStability = value; OnPropertyChanged("IsStability"); }
        }

        /// <summary>
        /// 光軸に対するしきい値を取得します。
        /// </summary>
        public int Threshold
        {
            get { return threshold; }
            // The processing thread sets this to the latest record's threshold cast to int, which
            // drops the fraction toward zero, e.g. -5.7 becomes -5.
            set { threshold = value; OnPropertyChanged("Threshold"); }
        }

        /// <summary>
        /// 測定データを取得します。
        /// </summary>
        public List<MonitorData> MonitorData
        {
            // Returns the live list, not a copy. The processing thread appends to it without a
            // lock, and InitMonitor clears it in place at each start.
            get { return monitorData; }
        }

        /// <summary>
        /// モニタリング開始時刻
        /// </summary>
        public DateTime StartTime { get; set; }

        /// <summary>
        /// センサーデータが有効かどうかを取得します。
        /// </summary>
        public bool IsEnabled
        {
            get { return isEnabled; }
            set { isEnabled = value; OnPropertyChanged("IsEnabled"); }
        }

        /// <summary>
        /// 安定度判定の開始状態を取得します。
        /// </summary>
        public bool IsPersistence
        {
            get { return isPersistence; }
            // While true, ProcessDataJob gathers records into stability windows. It is turned on
            // only by PersistenceStart and off only by PersistenceStop.
            set { isPersistence = value; OnPropertyChanged("IsPersistence"); }
        }

        /// <summary>
        /// 安定度[%]を取得します。
        /// </summary>
        public double StabilityValue
        {
            get { return stabilityValue; }
            // Holds 0 to 100 after a window closes, and 0 when cleared by PersistenceStop,
            // MonitorAbort or Disconnect.
            set { stabilityValue = value; OnPropertyChanged("StabilityValue"); }
        }

        /// <summary>
        /// ログ出力の開始状態を取得します。
        /// </summary>
        public bool IsLogging
        {
            get { return isLogging; }
            // While true, ProcessDataJob adds each new record to currentBuffer.
            set { isLogging = value; OnPropertyChanged("IsLogging"); }
        }

        #endregion Properties

        #region Events

        /// <summary>
        /// Each event starts with an empty handler, so the code raises them without a null check
        /// even when nobody has subscribed.
        /// </summary>
        public event EventHandler MonitorStarted = (s, e) => { };
        public event EventHandler MonitorStopped = (s, e) => { };
        public event EventHandler<SensorCommunicationEventArgs> CommunicationFailed = (s, e) => { };
        /// <summary>
        /// Raised on the processing thread, once for each record, after the record has been added
        /// to MonitorData.
        /// </summary>
        public event EventHandler<SensorCommunicationEventArgs> DataReceived = (s, e) => { };
        public event EventHandler LoggingStarted = (s, e) => { };
        /// <summary>
        /// Carries the slot index and a copy of that slot's records for the run that just ended.
        /// </summary>
        public event EventHandler<SensorLoggingEventArgs> LoggingStopped = (s, e) => { };
        public event EventHandler LoggingDataCleared = (s, e) => { };
        public event EventHandler PersistenceStarted = (s, e) => { };
        public event EventHandler PersistenceStopped = (s, e) => { };

        #endregion Events

        #region Sensorクラスの初期化

        /// <summary>
        /// Sensor クラスの新しいインスタンスを初期化します。
        /// </summary>
        public Sensor()
        {
            // シリアル通信初期化
            sctl = new SerialControl();

            // ログ初期化
            InitLogging();

            // 測定データ処理開始
            StartProcessingData();

            // コマンド送信処理開始
            StartSendCommand();
        }

        #endregion Sensorクラスの初期化

        #region Sensor外部更新プロパティ直後イベント発生による、Sensorの処理

        /// <summary>
        /// 初期化
        /// </summary>
        public void Init()
        {
            // Passes straight to the serial control. It does not touch the measurement state or
            // the two worker threads, which the constructor has already started.
            sctl.Init();
        }

        /// <summary>
        /// 光電粘膜測定の開始
        /// </summary>
        public bool MonitorStart()
        {
            // 常に初期化を行ってから接続する
            InitMonitor();

            // シリアル通信初期化、コネクト
            if (Connect())
            {
                // Raised once the port is open but before the setup chain runs, so VRMin, VRMax
                // and BasePhotolepsy are still 0 when listeners see it.
                MonitorStarted(this, EventArgs.Empty);

                // モード切替コマンド連続送信用
                sctl.Send(new FCCommand());
                // FCCommand is sent without assigning a reply handler here. The 100 ms pause comes
                // before the CommEnable request, whose reply starts the setup chain.
                Thread.Sleep(100);

                // モード切替し測定開始
                SetCommEnable();
                // True only means the port opened. Failures later in the chain are reported
                // through CommunicationFailed, not through this return value.
                return true;
            }
            else
            {
                // Connect has already stored false in IsConnected, so listeners have seen the
                // failed state before this returns.
                return false;
            }
        }

        /// <summary>
        /// 光電粘膜測定の停止
        /// </summary>
        public void MonitorStop()
        {
            // Clearing the queue and setting sendEnable stops pending requests from reaching the
            // sensor. The timer and the link are only stopped later, when the next tick or reply
            // finds monitorStop set.
            InitCommandSending();
            LoggingStop();
            PersistenceStop();

            // Every step of the setup chain, the timer tick and both sample steps check this flag
            // and close the link instead of sending.
            monitorStop = true;
            MonitorStopped(this, EventArgs.Empty);
        }

        /// <summary>
        /// 異常発生時のアボート停止
        /// </summary>
        private void MonitorAbort()
        {
            // Called from ErrorProc once retries run out. Unlike MonitorStop, it stops the timer
            // and disconnects at once, and it neither sets monitorStop nor raises MonitorStopped.
            InitCommandSending();
            LoggingStop();
            PersistenceStop();

            MonitorTimerStop();

            // Disconnect below also zeroes StabilityValue, so the displayed value ends at 0 either
            // way.
            ClearStabilityValue();

            Disconnect();
        }

        #region 安定度判定処理

        /// <summary>
        /// 安定度判定処理の開始
        /// </summary>
        /// <param name="persistenceTime">瞬きの持続時間</param>
        public void PersistenceStart(double persistenceTime)
        {
            // 測定していないときは何もしない
            if (!this.IsConnected)
                return;

            // 計測中は何もしない
            if (this.IsPersistence)
                return;

            Trace.WriteLine("PersistenceStart");

            // ProcessDataJob compares this value with TotalMilliseconds, so it is in milliseconds.
            this.persistenceTime = persistenceTime;
            // Only records stored after this call count: the start index is the current count, so
            // the window opens with the next stored record.
            this.persistenceData.Clear();

            // 現時点での測定データの個数保持
            this.persistenceStartIndex = this.monitorData.Count;

            // 瞬き計測の開始
            this.IsPersistence = true;

            PersistenceStarted(this, EventArgs.Empty);
        }

        /// <summary>
        /// 安定度判定処理の終了
        /// </summary>
        public void PersistenceStop()
        {
            // 計測中でないときは何もしない
            if (!this.IsPersistence)
                return;

            Trace.WriteLine("PersistenceStop");

            // 安定度の表示値をクリアしておき計測時の場合表示が消えるようにする
            ClearStabilityValue();
            // Clearing the flag makes ProcessDataJob stop adding records to persistenceData from
            // the next record onward.
            this.IsPersistence = false;

            PersistenceStopped(this, EventArgs.Empty);
        }

        /// <summary>
        /// 安定度計算の為の瞬き持続時間を変更時にクリア処理
        /// </summary>
        public void SetPersistenceTime(double value)
        {
            // 今後に送られてくる測定データに対して処理を行う
            this.persistenceTime = value;
            // Restarts the current window without changing IsPersistence, so a running judgement
            // carries on with the new length from the next record.
            this.persistenceData.Clear();
            this.persistenceStartIndex = this.monitorData.Count;
        }

        #endregion 安定度判定処理

        #region ログ＆ビデオ出力処理

        /// <summary>
        /// ログ＆ビデオ出力処理の初期化
        /// </summary>
        private void InitLogging()
        {
            // All slots are created once here and later only cleared, never replaced, so a
            // reference to a slot stays valid.
            this.loggingBuffer = new List<MonitorData>[LOGGING_BUFFER_COUNT];
            for (int i = 0; i < LOGGING_BUFFER_COUNT; ++i)
                this.loggingBuffer[i] = new List<MonitorData>();

            // -1 so that the first SetNextBuffer moves to slot 0. currentBuffer stays null until
            // then, which ProcessDataJob checks before adding.
            this.currentBufferIndex = -1;
        }

        /// <summary>
        /// 次のログ＆ビデオ出力先バッファを設定
        /// </summary>
        private void SetNextBuffer()
        {
            // Slots are used in the order 0, 1, 2, 0 and so on. The chosen slot is cleared before
            // reuse, which drops the run it held.
            ++this.currentBufferIndex;
            if (this.currentBufferIndex >= LOGGING_BUFFER_COUNT)
                this.currentBufferIndex = 0;

            this.currentBuffer = this.loggingBuffer[this.currentBufferIndex];
            this.currentBuffer.Clear();
        }

        /// <summary>
        /// ログ＆ビデオ出力処理開始
        /// </summary>
        public void LoggingStart()
        {
            // 測定していないときは何もしない
            if (!this.IsConnected)
                return;

            // 計測中は何もしない
            if (this.IsLogging)
                return;

            Trace.WriteLine("LoggingStart");

            // The slot is chosen and cleared before IsLogging is set, so records from this run
            // start in an empty buffer.
            SetNextBuffer();
            this.IsLogging = true;

            LoggingStarted(this, EventArgs.Empty);
        }

        /// <summary>
        /// ログ＆ビデオ出力処理終了
        /// </summary>
        public void LoggingStop()
        {
            // 計測中でないときは何もしない
            if (!this.IsLogging)
                return;

            Trace.WriteLine("LoggingStop");

            // Sends a copy of the buffer, so the data handed to listeners is not changed when this
            // slot is cleared on a later rotation. The processing thread adds under the same lock.
            List<MonitorData> data;
            lock (((ICollection)currentBuffer).SyncRoot)
            {
                data = new List<MonitorData>(currentBuffer);
            }
            // Index tells listeners which slot holds this run. The event is raised while IsLogging
            // is still true.
            this.LoggingStopped(this, 
                                new SensorLoggingEventArgs() 
                                {
                                    Index = currentBufferIndex,
                                    Data = data
                                });
            this.IsLogging = false;
        }

        /// <summary>
        /// ログ＆ビデオ出力データのクリア処理
        /// </summary>
        public void LoggingClear()
        {
            // ログ計測中はクリアしない
            if (this.IsLogging)
                return;

            Trace.WriteLine("LoggingClear");

            // Returns early while logging runs. Otherwise all slots are emptied but
            // currentBufferIndex is kept, so the next run still goes to the following slot.
            foreach (List<MonitorData> l in this.loggingBuffer)
                l.Clear();

            LoggingDataCleared(this, EventArgs.Empty);
        }

        #endregion ログ＆ビデオ出力処理

        #endregion Sensor外部更新プロパティ直後イベント発生による、Sensorの処理

        #region 内部処理

        #region 通信処理

        /// <summary>
        /// シリアル通信接続
        /// </summary>
        private bool Connect()
        {
            // 接続されていなかった場合だけ接続する
            if (!IsConnected)
            {
                sctl.Connect();
            }

            // IsConnected is read back from the serial control after the call, so a failed open
            // leaves it false and MonitorStart returns false.
            IsConnected = sctl.IsConnected;
            return IsConnected;
        }

        /// <summary>
        /// シリアル通信切断
        /// </summary>
        private void Disconnect()
        {
            // 接続されていた場合だけ切断する
            if (IsConnected)
            {
                sctl.Disconnect();
            }

            // プロパティ取得値クリア
            IsLightReceiving = false;
            // These status values are reset whether or not the port was open, and each reset
            // raises PropertyChanged.
            IsStability = false;
            Threshold = 0;
            StabilityValue = 0;

            IsConnected = sctl.IsConnected;
        }

        /// <summary>
        /// 測定前の初期化処理
        /// </summary>
        private void InitMonitor()
        {
            // Clearing monitorStop lets the stop checks in the chain, the timer and the send path
            // pass again. The sensor values are zeroed until the setup chain fills them.
            this.monitorStop = false;
            this.VRMin = 0.0;
            this.VRMax = 0.0;
            this.BasePhotolepsy = 0.0;
            // Clears the list returned by MonitorData in place, so anyone holding that reference
            // sees it emptied, and DataIndex restarts from 0.
            this.MonitorData.Clear();
            this.InitStartTime();
        }

        /// <summary>
        /// 測定時刻の初期化
        /// </summary>
        private void InitStartTime()
        {
            // 測定開始時刻の記録
            this.startDateTime = DateTime.Now;

            // 移動時刻表記をリセットする
            this.StartTime = new DateTime();
        }

        /// <summary>
        /// 通信成功レスポンス時の処理
        /// </summary>
        /// <param name="commType">通信タイプ</param>
        /// <param name="cmd">コマンド</param>
        /// <param name="len">長さ</param>
        /// <param name="action">リトライしない場合の処理</param>
        private void ReceivedProc(CommunicationType commType, Command cmd, int len, Action action)
        {
            // Passes a retry action that does nothing. A failed check still counts toward the
            // retry limit and can abort, but nothing is sent again.
            ReceivedProc(commType, cmd, len, action, () => { });
        }

        /// <summary>
        /// 通信成功レスポンス時の処理
        /// </summary>
        /// <param name="commType">通信タイプ</param>
        /// <param name="cmd">コマンド</param>
        /// <param name="len">長さ</param>
        /// <param name="action">リトライしない場合の処理</param>
        /// <param name="retryAction">リトライする場合の処理</param>
        private void ReceivedProc(CommunicationType commType, Command cmd, int len, Action action, Action retryAction)
        {
            // コマンドの同期用イベントハンドラを解除
            sctl.CommandReceived = null;

            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                // A stop request wins over the reply: the reply is dropped, the timer is stopped
                // and the link is closed, and no event is raised.
                MonitorTimerStop();
                Disconnect();
                return;
            }

            // result true marks a failure to hand to ErrorProc. It is set only by a failed check
            // or by an exception from the success action.
            bool result = false;
            CommunicationErrorType errType = CommunicationErrorType.None;
            // A negative expected length skips the length check. Otherwise the frame must be
            // exactly len bytes, and a mismatch is reported as InvalidData without a checksum
            // test.
            if ((len < 0) || (cmd.Data.Length == len))
            {
                if (cmd.SumCheck())
                {
                    // Only response types 60 and F4 count as success. Any other type is a
                    // ResponseError and goes to the retry path.
                    if ((cmd.GetResponse() == ResponseType.Type60
                        || cmd.GetResponse() == ResponseType.TypeF4))
                    {
                        try
                        {
                            // The success action reads the reply and usually sends the next
                            // command. An exception anywhere in it is logged and retried through
                            // ErrorProc as Unknown.
                            action();
                        }
                        catch (Exception e)
                        {
                            Trace.WriteLine(string.Format("Exception occurred {0} {1}", e.Message, e.StackTrace));
                            result = true;
                            errType = CommunicationErrorType.Unknown;
                        }
                    }
                    else
                    {
                        Trace.WriteLine("Response error");
                        result = true;
                        errType = CommunicationErrorType.ResponseError;
                    }
                }
                else
                {
                    Trace.WriteLine("SumCheck error");
                    result = true;
                    errType = CommunicationErrorType.CheckSumError;
                }
            }
            else
            {
                result = true;
                errType = CommunicationErrorType.InvalidData;
            }

            if (result)
            {
                ErrorProc(commType, errType, retryAction);
            }
        }

        /// <summary>
        /// 通信エラー発生時の処理
        /// </summary>
        /// <param name="commType">通信タイプ</param>
        /// <param name="errType">エラータイプ</param>
        /// <param name="retryAction">リトライする場合の処理</param>
        private void ErrorProc(CommunicationType commType, CommunicationErrorType errType, Action retryAction)
        {
            // retryCount counts failures of the current step and is reset to 0 each time a step
            // sends its first request. With CommRetryCount 3, failures one to three resend, and
            // the fourth aborts.
            retryCount++;
            if (retryCount <= ApplicationSetting.Object.CommRetryCount)
            {
                Trace.WriteLine(string.Format("retry {0}", retryCount));

                retryAction();
            }
            else
            {
                Trace.WriteLine(string.Format("{0} {1}", commType, errType));

                // The abort runs before the event, so when CommunicationFailed runs, the link is
                // already closed and the status values cleared.
                MonitorAbort();

                CommunicationFailed(this, new SensorCommunicationEventArgs()
                                                {
                                                    Type = commType,
                                                    Error = errType
                                                });
            }
        }

        /// <summary>
        /// エラータイプ取得
        /// </summary>
        /// <param name="recvType"></param>
        /// <returns></returns>
        private CommunicationErrorType GetErrorType(ReceiveEventType recvType)
        {
            // Any other event type, including Received, maps to None.
            switch (recvType)
            {
                case ReceiveEventType.InvalidDataReceived: return CommunicationErrorType.InvalidData;
                case ReceiveEventType.Timeout: return CommunicationErrorType.Timeout;
            }

            return CommunicationErrorType.None;
        }
        #endregion 通信処理

        #region センサー操作

        /// <summary>
        /// 通信有効指示を行うことで、
        /// センサーにモードを切り替える
        /// </summary>
        private void SetCommEnable()
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                Disconnect();
                return;
            }

            retryCount = 0;
            // The handler is assigned before Send so that a reply has a handler waiting.
            // ReceivedProc clears it on each reply, and the retry actions assign it again.
            sctl.CommandReceived = sctl_CommEnableReplyReceived;
            sctl.Send(new CommEnableCommand());
        }

        /// <summary>
        /// SetCommEnable レスポンス応答時処理
        /// </summary>
        private void sctl_CommEnableReplyReceived(object sender, SerialControlCommandReceivedEventArgs e)
        {
            if (e.EventType == ReceiveEventType.Received)
            {
                // REPLY_LENGTH is the exact frame size required for this reply. On success, the
                // chain moves on to GetVRmin.
                ReceivedProc(CommunicationType.CommEnable, e.Command, CommEnableCommand.REPLY_LENGTH, () =>
                {
                    // 最小値 GetVRmin 情報取得
                    this.GetVRmin();
                },
                () =>
                {
                    sctl.CommandReceived = sctl_CommEnableReplyReceived;
                    sctl.Send(new CommEnableCommand());
                });
            }
            else
            {
                // Timeouts and invalid frames go straight to ErrorProc, bypassing ReceivedProc and
                // its monitorStop check, so they count toward the retry limit and resend.
                ErrorProc(CommunicationType.CommEnable, GetErrorType(e.EventType),
                    () =>
                    {
                        sctl.CommandReceived = sctl_CommEnableReplyReceived;
                        sctl.Send(new CommEnableCommand());
                    });
            }
        }

        /// <summary>
        /// VR値の最小値を取得する
        /// </summary>
        private void GetVRmin()
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                Disconnect();
                return;
            }

            retryCount = 0;
            sctl.CommandReceived = sctl_VRminReceived;
            sctl.Send(new GetVRminCommand());
        }

        /// <summary>
        /// GetVRmin レスポンス応答時処理
        /// </summary>
        private void sctl_VRminReceived(object sender, SerialControlCommandReceivedEventArgs e)
        {
            if (e.EventType == ReceiveEventType.Received)
            {
                ReceivedProc(CommunicationType.GetVRmin, e.Command, GetVRminCommand.REPLY_LENGTH, () =>
                {
                    EndiannessBinaryReader reader = e.Command.GetReader();
                    reader.Seek(Command.DATA_OFFSET, SeekOrigin.Begin);
                    // Read as an unsigned 32-bit value at DATA_OFFSET and stored as a double for
                    // the threshold math in ProcessDataJob.
                    VRMin = reader.ReadUInt32();

                    // 最大値 GetVRmax 情報取得
                    this.GetVRmax();
                },
                () =>
                {
                    sctl.CommandReceived = sctl_VRminReceived;
                    sctl.Send(new GetVRminCommand());
                });
            }
            else
            {
                ErrorProc(CommunicationType.GetVRmin, GetErrorType(e.EventType),
                    () =>
                    {
                        sctl.CommandReceived = sctl_VRminReceived;
                        sctl.Send(new GetVRminCommand());
                    });
            }
        }

        /// <summary>
        /// VR値の最大値を取得する
        /// </summary>
        private void GetVRmax()
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                Disconnect();
                return;
            }

            retryCount = 0;
            sctl.CommandReceived = sctl_VRmaxReceived;
            sctl.Send(new GetVRmaxCommand());
        }

        /// <summary>
        /// GetVRmax レスポンス応答時処理
        /// </summary>
        private void sctl_VRmaxReceived(object sender, SerialControlCommandReceivedEventArgs e)
        {
            if (e.EventType == ReceiveEventType.Received)
            {
                ReceivedProc(CommunicationType.GetVRmax, e.Command, GetVRmaxCommand.REPLY_LENGTH, () =>
                {
                    EndiannessBinaryReader reader = e.Command.GetReader();
                    reader.Seek(Command.DATA_OFFSET, SeekOrigin.Begin);
                    // Same layout as the VRmin reply. VRMax and VRMin together fix tZero and the
                    // threshold scale.
                    VRMax = reader.ReadUInt32();

                    // 基準位置 GetBasePhotolepsy 情報取得
                    GetBasePhotolepsy();
                },
                () =>
                {
                    sctl.CommandReceived = sctl_VRmaxReceived;
                    sctl.Send(new GetVRmaxCommand());
                });
            }
            else
            {
                ErrorProc(CommunicationType.GetVRmax, GetErrorType(e.EventType),
                    () =>
                    {
                        sctl.CommandReceived = sctl_VRmaxReceived;
                        sctl.Send(new GetVRmaxCommand());
                    });
            }
        }

        /// <summary>
        /// 光電粘膜の受光量の基準値を取得する
        /// </summary>
        private void GetBasePhotolepsy()
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                Disconnect();
                return;
            }

            retryCount = 0;
            sctl.CommandReceived = sctl_BasePhotolepsyReceived;
            sctl.Send(new GetBasePhotolepsyCommand());
        }

        /// <summary>
        /// GetBasePhotolepsy レスポンス応答時処理
        /// </summary>
        private void sctl_BasePhotolepsyReceived(object sender, SerialControlCommandReceivedEventArgs e)
        {
            if (e.EventType == ReceiveEventType.Received)
            {
                ReceivedProc(CommunicationType.GetBasePhotolepsy, e.Command, GetBasePhotolepsyCommand.REPLY_LENGTH, () =>
                {
                    EndiannessBinaryReader reader = e.Command.GetReader();
                    reader.Seek(Command.DATA_OFFSET, SeekOrigin.Begin);
                    // Once the base value is read, the queue is reset and sendEnable is set, then
                    // the timer starts. This ends the setup chain and begins the sample loop.
                    BasePhotolepsy = reader.ReadUInt32();

                    // 光電粘膜 測定前の初期化処理
                    InitCommandSending();

                    // 光電粘膜 測定開始
                    MonitorTimerStart();
                },
                () =>
                {
                    sctl.CommandReceived = sctl_BasePhotolepsyReceived;
                    sctl.Send(new GetBasePhotolepsyCommand());
                });
            }
            else
            {
                ErrorProc(CommunicationType.GetBasePhotolepsy, GetErrorType(e.EventType),
                    () =>
                    {
                        sctl.CommandReceived = sctl_BasePhotolepsyReceived;
                        sctl.Send(new GetBasePhotolepsyCommand());
                    });
            }
        }

        #endregion センサー操作

        #region センサーデータ同期処理

        /// <summary>
        /// 光電粘膜 測定開始
        /// </summary>
        private void MonitorTimerStart()
        {
            // タイマを使って一定間隔で行う
            if (monitorTimer == null)
            {
                // The timer and its handler are created once and reused by later starts.
                // MonitorTimerClose removes the handler before discarding the timer, so it is not
                // attached twice.
                monitorTimer = new System.Timers.Timer();
                monitorTimer.Elapsed += new ElapsedEventHandler(monitorTimer_Elapsed);
            }
            // The interval is read from the settings on every start, so a changed setting takes
            // effect at the next MonitorStart.
            monitorTimer.Interval = ApplicationSetting.Object.MonitoringInterval;
            monitorTimer.Start();
        }

        /// <summary>
        /// 光電粘膜 測定停止
        /// </summary>
        private void MonitorTimerStop()
        {
            if (monitorTimer != null)
            {
                monitorTimer.Stop();
            }
        }

        /// <summary>
        /// 光電粘膜 測定終了
        /// </summary>
        private void MonitorTimerClose()
        {
            if (monitorTimer != null)
            {
                // The handler is removed and the field set to null, so a later MonitorTimerStart
                // builds a fresh timer.
                monitorTimer.Elapsed -= new ElapsedEventHandler(monitorTimer_Elapsed);
                monitorTimer.Stop();
                monitorTimer.Close();
                monitorTimer.Dispose();
                monitorTimer = null;
            }
        }

        /// <summary>
        /// 光電粘膜、定期的に呼ばれ、キューに入れる
        /// </summary>
        private void monitorTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                MonitorTimerStop();
                Disconnect();
                return;
            }

            lock (((ICollection)sendQueue).SyncRoot)
            {
                // 更新しきっていない場合は、更新しない(センサの処理能力分しか更新できないため)
                if (sendQueue.Count == 0)
                {
                    // A request is queued only when the queue is empty. Ticks that arrive while
                    // one is waiting are dropped, so at most one request waits at a time.
                    sendQueue.Enqueue(new MonitorData());
                }
            }
        }

        /// <summary>
        /// 光電粘膜 測定前の初期化処理
        /// </summary>
        private void InitCommandSending()
        {
            ClearSendQueue();
            // Setting sendEnable lets the send thread take the next request even if an earlier
            // sample left it false by never getting a successful VRValue reply.
            sendEnable = true;
        }

        /// <summary>
        /// 光電粘膜 送出キューのクリア
        /// </summary>
        private void ClearSendQueue()
        {
            lock (((ICollection)sendQueue).SyncRoot)
            {
                sendQueue.Clear();
            }
        }

        // 光電粘膜測定送信用コマンドの実装
        #region 光電粘膜測定送信用のコマンドの実装

        /// <summary>
        /// 光電粘膜、光電粘膜測定送信用のコマンド送信の開始(スレッド)
        /// </summary>
        private void StartSendCommand()
        {
            if (sendCommandThread == null)
            {
                sendCommandThread = new Thread(new ThreadStart(SendCommandJob));
            }

            cmdSending = true;
            // Called from the constructor, so this thread runs for the object's whole life and
            // keeps polling even when nothing is being measured.
            sendCommandThread.Start();
        }

        /// <summary>
        /// 光電粘膜、光電粘膜測定送信用のコマンド送信の終了(スレッド)
        /// </summary>
        private void EndSendCommand()
        {
            // The loop sees the cleared flag on its next pass. Join then waits with no time limit.
            cmdSending = false;

            if (sendCommandThread != null)
            {
                sendCommandThread.Join();
                sendCommandThread = null;
            }
        }

        /// <summary>
        /// 光電粘膜 送信用のコマンド送信処理(スレッド内で動く処理)
        /// </summary>
        private void SendCommandJob()
        {
            while (cmdSending)
            {
                // sendEnable is cleared when a request is taken and set again only after its
                // VRValue reply succeeds, so only one sample is in flight at a time.
                if (sendEnable)
                {
                    MonitorData data = null;

                    lock (((ICollection)sendQueue).SyncRoot)
                    {
                        if (sendQueue.Count > 0)
                        {
                            data = sendQueue.Dequeue();
                        }
                    }

                    // 光量取得
                    if (data != null)
                    {
                        sendEnable = false;
                        // Time is measured from startDateTime at the moment the request leaves the
                        // queue, not when the reply arrives.
                        data.Time = TimeSpan.FromTicks(DateTime.Now.Ticks - startDateTime.Ticks);

                        GetPhotolepsy(data);
                    }
                }

                // The 1 ms sleep keeps the poll from spinning at full speed when nothing is
                // queued.
                Thread.Sleep(1);
            }
        }

        /// <summary>
        /// 光量を取得する
        /// </summary>
        private void GetPhotolepsy(MonitorData data)
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                // As in the other steps, a stop request found here stops the timer and closes the
                // link instead of sending.
                MonitorTimerStop();
                Disconnect();
                return;
            }

            // The stopwatch traces the time between successive Photolepsy requests, then is reset
            // and restarted for the next one.
            sw.Stop();
            Trace.WriteLine(string.Format("{0}[msec]", sw.ElapsedMilliseconds));
            sw.Reset();
            sw.Start();

            retryCount = 0;
            sctl.CommandReceived = sctl_PhotolepsyReceived;
            // The MonitorData goes out with the command and comes back as e.Arg, which is how the
            // reply finds the record to fill.
            sctl.Send(new GetPhotolepsyCommand(), data);
        }

        /// <summary>
        /// GetPhotolepsy レスポンス応答時処理
        /// </summary>
        private void sctl_PhotolepsyReceived(object sender, SerialControlCommandReceivedEventArgs e)
        {
            if (e.EventType == ReceiveEventType.Received)
            {
                Command cmd = e.Command;
                MonitorData data = e.Arg as MonitorData;

                ReceivedProc(CommunicationType.GetPhotolepsy, cmd, GetPhotolepsyCommand.REPLY_LENGTH, () =>
                {
                    EndiannessBinaryReader reader = cmd.GetReader();
                    reader.Seek(Command.DATA_OFFSET, SeekOrigin.Begin);
                    // After DATA_OFFSET the reply holds a light-received byte, a stability byte
                    // and then an unsigned 16-bit light value.
                    IsLightReceiving = reader.ReadBoolean();
                    IsStability = reader.ReadBoolean();
                    data.Photolepsy = reader.ReadUInt16();

                    // VR値取得開始
                    GetVRValue(data);
                },
                () =>
                {
                    sctl.CommandReceived = sctl_PhotolepsyReceived;
                    sctl.Send(new GetPhotolepsyCommand(), data);
                });
            }
            else
            {
                ErrorProc(CommunicationType.GetPhotolepsy, GetErrorType(e.EventType),
                    () =>
                    {
                        // On a timeout or an invalid frame, the record is taken again from e.Arg,
                        // and nothing is resent if it is not a MonitorData.
                        MonitorData data = e.Arg as MonitorData;
                        if (data != null)
                        {
                            sctl.CommandReceived = sctl_PhotolepsyReceived;
                            sctl.Send(new GetPhotolepsyCommand(), data);
                        }
                    });
            }
        }

        #endregion

        /// <summary>
        /// VR値を取得する
        /// </summary>
        private void GetVRValue(MonitorData data)
        {
            // 測定停止操作があった場合は後片付けのみ行って終了する
            if (monitorStop)
            {
                MonitorTimerStop();
                Disconnect();
                return;
            }

            retryCount = 0;
            sctl.CommandReceived = sctl_VRValueReceived;
            sctl.Send(new GetVRValueCommand(), data);
        }

        /// <summary>
        /// GetVRValue レスポンス応答時処理
        /// </summary>
        private void sctl_VRValueReceived(object sender, SerialControlCommandReceivedEventArgs e)
        {
            if (e.EventType == ReceiveEventType.Received)
            {
                Command cmd = e.Command;
                MonitorData data = e.Arg as MonitorData;

                ReceivedProc(CommunicationType.GetVRValue, cmd, GetVRValueCommand.REPLY_LENGTH, () =>
                {
                    EndiannessBinaryReader reader = cmd.GetReader();
                    reader.Seek(Command.DATA_OFFSET, SeekOrigin.Begin);
                    // The filled record is handed to the processing thread under the commData
                    // lock, and only after that is sendEnable set to allow the next sample.
                    data.VRValue = reader.ReadUInt16();
                    lock (((ICollection)commData).SyncRoot)
                    {
                        commData.Add(data);
                    }

                    this.sendEnable = true;
                },
                () =>
                {
                    sctl.CommandReceived = sctl_VRValueReceived;
                    sctl.Send(new GetVRValueCommand(), data);
                });
            }
            else
            {
                ErrorProc(CommunicationType.GetVRValue, GetErrorType(e.EventType),
                    () =>
                    {
                        MonitorData data = e.Arg as MonitorData;
                        if (data != null)
                        {
                            sctl.CommandReceived = sctl_VRValueReceived;
                            sctl.Send(new GetVRValueCommand(), data);
                        }
                    });
            }
        }

        #endregion センサーデータ同期処理

        #region センサーデータ処理

        /// <summary>
        /// 光電粘膜 センサーデータ処理の開始(スレッド)
        /// </summary>
        private void StartProcessingData()
        {
            if (processDataThread == null)
            {
                processDataThread = new Thread(new ThreadStart(ProcessDataJob));
            }

            dataProcessing = true;
            // Also started from the constructor, so records are processed whenever they arrive,
            // with no separate start call.
            processDataThread.Start();
        }

        /// <summary>
        /// 光電粘膜、センサーデータ処理の終了(スレッド)
        /// </summary>
        private void EndProcessingData()
        {
            dataProcessing = false;

            if (processDataThread != null)
            {
                // Join waits at most 500 ms, and the field is cleared whether or not the thread
                // has ended.
                processDataThread.Join(500);
                processDataThread = null;
            }
        }

        /// <summary>
        /// 光電粘膜、センサーデータ処理(スレッド内で動く処理)
        /// </summary>
        private void ProcessDataJob()
        {
            while (dataProcessing)
            {
                List<MonitorData> data = new List<MonitorData>();

                lock (((ICollection)commData).SyncRoot)
                {
                    if (commData.Count > 0)
                    {
                        // The records are copied out and the shared list emptied under the lock,
                        // then worked on outside it. The reply callback only waits for the copy,
                        // not for the math and events.
                        data.AddRange(commData);
                        commData.Clear();
                    }
                }

                if (data.Count > 0)
                {
                    foreach (MonitorData m in data)
                    {
                        ushort tZero;
                        double diff;

                        // 光軸からのしきい値を算出
                        tZero = (ushort)(((VRMax - VRMin) / 13.0) + VRMin);
                        if (m.VRValue < tZero)
                        {
                            diff = tZero - VRMin;
                            // diff is 0 when tZero equals VRMin. For example, VRMin 100 and VRMax
                            // 110 give tZero 100.77, cut to 100, so a VRValue below 100 lands here
                            // and the threshold is set to 0.
                            if (diff == 0)
                            {
                                Trace.WriteLine(string.Format("zero divide, tZero={0} VRMin={1}", tZero, VRMin));
                                m.Threshold = 0;
                            }
                            else
                            {
                                // Below tZero, values map from the range VRMin to tZero onto -10
                                // to 0. For example, VRMin 100, tZero 200 and VRValue 150 give (50
                                // * 10) / 100 - 10 = -5.
                                m.Threshold = (((m.VRValue - VRMin) * 10) / diff) - 10;
                            }
                        }
                        else
                        {
                            diff = VRMax - tZero;
                            if (diff == 0)
                            {
                                Trace.WriteLine(string.Format("zero divide, VRMax={0} tZero={1}", VRMax, tZero));
                                m.Threshold = 0;
                            }
                            else
                            {
                                // At or above tZero, values map from the range tZero to VRMax onto
                                // 0 to 31. For example, tZero 200, VRMax 1400 and VRValue 800 give
                                // (600 * 31) / 1200 = 15.5.
                                m.Threshold = ((m.VRValue - tZero) * 31) / diff;
                            }
                        }

                        // 光電粘膜の差分値算出
                        if (BasePhotolepsy == 0)
                        {
                            Trace.WriteLine(string.Format("zero divide, BasePhotolepsy={0}", BasePhotolepsy));
                            m.PhotolepsyPct = 0;
                        }
                        else
                        {
                            // PhotolepsyPct is the threshold minus the percent change of the light
                            // value from the base. For example, base 2000, light 1800 and
                            // threshold -5 give -5 - (-10) = 5.
                            m.PhotolepsyPct = m.Threshold - ((m.Photolepsy - BasePhotolepsy) * 100 / BasePhotolepsy);
                        }

                        // ここで、全体で丸め込みを行っておく
                        m.Round();

                        // The values traced here are the ones left after Round has run on the
                        // record.
                        Trace.WriteLine(string.Format(
                            "Time={0} VRValue={1} VRMin={2} VRMax={3} Thresh={4} " +
                            "Photolepsy={5} PhotolepsyPct={6} BasePhotolepsy={7}",
                            m.Time, m.VRValue, VRMin, VRMax, m.Threshold,
                            m.Photolepsy, m.PhotolepsyPct, BasePhotolepsy));

                        // プロパティ更新
                        this.Threshold = (int)m.Threshold;
                        // The record is added without a lock, and DataIndex is its position right
                        // after the add, so it indexes into MonitorData.
                        this.MonitorData.Add(m);
                        this.DataReceived(this, 
                                          new SensorCommunicationEventArgs() 
                                          { Type = CommunicationType.GetVRValue, 
                                            Error = CommunicationErrorType.None,
                                            Data = m,
                                            DataIndex = this.MonitorData.Count - 1 });

                        // 記録用に加える
                        if (this.IsLogging && this.currentBuffer != null)
                            lock (((ICollection)this.currentBuffer).SyncRoot)
                                this.currentBuffer.Add(m);

                        // 安定度判定用データの積算(データの個数しか見ないからリセットタイミングは特に必要なし)
                        if (this.IsPersistence && this.monitorData.Count > this.persistenceStartIndex)
                        {
                            // start is the first record stored after the window opened; the Count
                            // check above ensures that index exists. span is how long after that
                            // record the current one was taken.
                            MonitorData start = this.monitorData[this.persistenceStartIndex];
                            TimeSpan cur = m.Time;
                            TimeSpan span = new TimeSpan(cur.Ticks - start.Time.Ticks);  // 瞬きが発生してからどのくらい経ったか

                            // データを積算
                            this.persistenceData.Add(m);

                            // 持続時間を経過したら安定度判定を行う
                            if (span.TotalMilliseconds >= this.persistenceTime)
                            {
                                // The window closes on the first record at or past
                                // persistenceTime, and that record is included. For example,
                                // records every 50 ms with persistenceTime 1000 give 21 records,
                                // covering 0 to 1000 ms.
                                UpdateStabilityValue();  // 安定度表示を更新
                                
                                // 再閾値判定用の積算，個数の初期化
                                this.persistenceData.Clear();
                                // The next window starts with the next stored record, so
                                // consecutive windows do not share records.
                                this.persistenceStartIndex = this.monitorData.Count;
                            }
                        }

                    }    // foreach

                }    // if

                // The 1 ms sleep keeps the loop from spinning at full speed when no records are
                // waiting.
                Thread.Sleep(1);
            }    // while

        }
        #endregion センサーデータ処理

        #region 安定度判定処理

        /// <summary>
        /// 安定度表示を更新(瞬き計測器からのみ呼ばれる)
        /// </summary>
        private void UpdateStabilityValue()
        {
            //
            // 安定度計算。
            // 積算された測定データの最大・最小・平均から算出する。
            //
            StabilityValue = CalcStabilityValue(persistenceData);
        }

        /// <summary>
        /// モニタのデータの安定値を数値で返す
        /// </summary>
        private double CalcStabilityValue(IEnumerable<MonitorData> data)
        {
            double sum = 0.0;
            // max and min start at the extreme double values, so the first record sets both.
            double max = double.MinValue;
            double min = double.MaxValue;

            foreach (MonitorData d in data)
            {
                sum += d.PhotolepsyPct;
                if (d.PhotolepsyPct > max)
                    max = d.PhotolepsyPct;
                if (d.PhotolepsyPct < min)
                    min = d.PhotolepsyPct;
            }

            // The mean is taken over the closed window's records, the same list
            // UpdateStabilityValue passes in as data.
            double mean = sum / persistenceData.Count; // 平均値
            // For example, values 48, 50 and 52 give a mean of 50 and a spread of 4, so 100 - 4 *
            // 100 / 50 = 92. The spread is taken against the mean's size, so values -4, -5 and -6
            // give 60.
            double value = 100.0 - ((max - min) * 100.0 / Math.Abs(mean)); // 最大と最小の差分の割合
            // The clamp keeps the result between 0 and 100 when the spread is larger than the
            // mean.
            if (value < 0.0)
                value = 0.0;
            if (value > 100.0)
                value = 100.0;

            // Traces the inputs along with the clamped result, so the trace shows the value
            // exactly as stored.
            Trace.WriteLine(string.Format("sum={0} cnt={1} mean={2:F2} max={3} min={4} stabilityValue={5}", sum, persistenceData.Count, mean, max, min, value));

            return value;
        }

        /// <summary>
        /// 安定度表示をクリア（非表示にするのみ）
        /// </summary>
        private void ClearStabilityValue()
        {
            // Zero is the value used here for nothing shown. It is also what Disconnect writes
            // through the StabilityValue property.
            StabilityValue = 0.0;
        }

        #endregion 安定度判定処理

        #region プロパティ変更通知

        /// <summary>
        /// プロパティが変更されたときに発生します。
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = (s, e) => { };

        /// <summary>
        /// プロパティが変更されたことを通知します。
        /// </summary>
        private void OnPropertyChanged(string name)
        {
            // PropertyChanged starts with an empty handler, so this raises the event without a
            // null check.
            PropertyChanged(this, new PropertyChangedEventArgs(name));
        }

        #endregion プロパティ変更通知

        #region デバッグ用

        /// <summary>
        /// デバッグ用処理時間計測クラス
        /// </summary>
        private Stopwatch sw = new Stopwatch();

        #endregion デバッグ用

        #endregion 内部処理

        #region Dispose

        /// <summary>
        /// デストラクタ
        /// </summary>
        ~Sensor()
        {
            // ファイナライザから Dispose(false) をコールする。
            Dispose(false);
        }

        /// <summary>
        /// リソースの解放
        /// </summary>
        public void Dispose()
        {
            // Dispose(void) メソッドをコールすることにより、GC からのファイナライズ処理を
            // 抑制させる（事実上 Dispose が２度行われるのを防ぐ）
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// リソースの解放
        /// </summary>
        private void Dispose(bool disposing)
        {
            // Only this branch does any work. The order is timer first, so no new requests are
            // queued, then the send thread, then the processing thread, then the serial link.
            if (disposing)
            {
                // マネージ リソースを解放する。

                // 測定用のタイマの終了
                MonitorTimerClose();

                // 送信用コマンドの処理スレッドの終了
                EndSendCommand();

                // センサーデータ処理スレッドの終了
                EndProcessingData();

                // シリアル通信の切断
                Disconnect();
            }
        }

        #endregion Dispose
    }
}
