using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using System.IO;
using System.Threading;
using System.Globalization;

namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// Debug Logger
    /// </summary>
    public class DebugLogger
    {
        private const string LogFolder = @"\DebugLogs\";
        //Queue
        private Queue<string> QueueLog;

        //Singleton
        private static DebugLogger instance = new DebugLogger();
        public static DebugLogger Instance
        {
            get { return instance; }
        }

        // Logging Thread
        private Thread _threadLogLoop;
        private bool doLogLoop;

        /// <summary>
        /// Path to the root folder of logging
        /// </summary>
        public string LoggingRootPath
        {
            private get;
            set;
        }

        /// <summary>
        /// Log output level( Default is LogLevel.NONE)
        /// </summary>
        private LogLevel _level = LogLevel.NONE;
        private Object lockObject = new Object();

        private DateTime expiredDate = new DateTime();

        /// <summary>
        /// Constructor
        /// </summary>
        public DebugLogger()
        {
            //Memory has been secured
            QueueLog = new Queue<string>();
        }
        /// <summary>
        /// Log Level setting
        /// </summary>
        /// <param name="level"></param>
        public void SetLogLevel(LogLevel level)
        {
            _level = level;

            //In the case of log level setting, Logging folder has always been created.
            string path = LoggingRootPath + LogFolder;
            if (!Directory.Exists(path))
            {
                try
                {
                    Directory.CreateDirectory(path);
                }
                catch (Exception e)
                {
                    Trace.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss. - ") + string.Format("{0}:{1}", e.Message, e.StackTrace));
                }
            }
        }
        /// <summary>
        /// Start proceedings of the logging loop
        /// </summary>
        public void LoggingStart()
        {
            doLogLoop = true;
            //Activating the thread dedicated to the logging process
            _threadLogLoop = new Thread(LoggingLoop);
            _threadLogLoop.Start();
        }

        /// <summary>
        /// Stop proceedings of the logging loop
        /// </summary>
        public void LoggingStop()
        {
            doLogLoop = false;
            if (_threadLogLoop!=null)
            {
                _threadLogLoop.Join();
                _threadLogLoop = null;
            }
        }

        /// <summary>
        /// Execution in the dedicated thread, execute logging process
        /// </summary>
        private void LoggingLoop()
        {
            // After LoggingStop the loop runs on until what was queued before it is written.
            while (doLogLoop || QueueLog.Count > 0)
            {

                //Slightly put the wait
                Thread.Sleep(1);

                List<string> outputList = null;
                // Dequeue (to be taken out of the queue just what is put in)
                lock (((ICollection)QueueLog).SyncRoot)
                {
                    if (QueueLog.Count > 0)
                    {
                        if (outputList == null)
                        {
                            outputList = new List<string>();
                        }
                        
                        int count = QueueLog.Count;
                        for (int i = 0; i < count; i++)
                        {
                            string log = QueueLog.Dequeue();
                            outputList.Add(log);
                        }
                    }
                }

                // Since Queue is not empty, will execute logging.
                if (outputList != null && outputList.Count > 0)
                {
                    WriteLog(outputList);
                }
            }
        }

        /// <summary>
        /// Write logging has dequeued.
        /// </summary>
        /// <returns></returns>
        private void WriteLog(List<string> logs)
        {
            ExpiredDeleteLogFile();

            //File output
            StringBuilder path = new StringBuilder(LoggingRootPath);
            path.Append(LogFolder);
            path.Append(string.Format("{0:D4}{1:D2}{2:D2}.log"
                , DateTime.Today.Year
                , DateTime.Today.Month
                , DateTime.Today.Day));
            
            StreamWriter sw = null;

            try
            {

                sw = new StreamWriter(path.ToString(), true, Encoding.GetEncoding("Shift_JIS"));

                foreach (string item in logs)
                {
                    sw.WriteLine(item);
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss. - ") + string.Format("{0}:{1}", e.Message, e.StackTrace));
            }
            finally
            {
                if (sw != null)
                {
                    sw.Flush();
                    sw.Close();
                    sw.Dispose();
                }
            }            
        }

        /// <summary>
        /// Queuing the logging
        /// </summary>
        public string WriteLog(LogLevel level, string name, string comment)
        {
            string log = string.Empty;

            if (level < _level)
            {
                return log;
            }

            // Queue of lock (queue is a normal resource that is not thread safety)
            // Dequeueing is performed in the dedicated thread, so locking is performed
            lock (((ICollection)QueueLog).SyncRoot)
            {
                StringBuilder builder = new StringBuilder(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff"));
                builder.Append(" ");
                builder.Append(name);
                builder.Append(" - ");
                builder.Append(comment);

                QueueLog.Enqueue(builder.ToString());
                log = builder.ToString();
            }

            return log;
        }

        private void ExpiredDeleteLogFile()
        {
            DateTime currentDate = DateTime.Now;

            if (expiredDate.Year == currentDate.Year && expiredDate.Month == currentDate.Month && expiredDate.Day == currentDate.Day)
            {
                return;
            }

            expiredDate = currentDate;

            // 1 month
            DateTime dt = currentDate.AddMonths(-1);
            DirectoryInfo dir = new DirectoryInfo(LoggingRootPath + LogFolder);
            // A folder that SetLogLevel did not make holds no old logs.
            if (!dir.Exists)
            {
                return;
            }

            foreach (FileInfo fi in dir.GetFiles())
            {
                if (fi.Extension.ToLower() == ".log")
                {
                    DateTime dtlog;
                    if (DateTime.TryParseExact(Path.GetFileNameWithoutExtension(fi.Name),
                    "yyyyMMdd", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, out dtlog))
                    {
                        if (dt > dtlog)
                        {
                            try
                            {
                                File.Delete(fi.FullName);
                            }
                            catch (Exception e)
                            {
                                Trace.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss. - ") + string.Format("{0}:{1}", e.Message, e.StackTrace));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Log Level
        /// </summary>
        public enum LogLevel
        {
            DEBUG = 0,
            INFO = 1,
            WARN = 2,
            ERROR = 3,
            NONE = 4,
        };
    }
}
