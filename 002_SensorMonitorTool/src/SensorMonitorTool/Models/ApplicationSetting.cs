/*
 * Holds the serial-port, timing and graph settings as one shared instance that is read from and
 * written to an XML file in the user's local application data folder. Object creates default
 * settings on first use. Load replaces the instance with the file contents, or with defaults when
 * deserialization returns null, and then runs Varidation to repair values. Save writes whatever
 * instance is current. Only ThresholdVisible and TimePeriodVisible raise PropertyChanged; the
 * others are plain auto-properties.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Media;
using System.Xml.Serialization;

using System.IO.Ports;
using SensorMonitorTool.Modules;

namespace SensorMonitorTool.Models
{
	public class ApplicationSetting : INotifyPropertyChanged
	{
		/// <summary>
		/// MonitoringInterval is clamped to 30–100 by Varidation and then rounded to a multiple of
		/// 10.
		/// </summary>
		private const int Min_MonitoringInterval						 = 30;
		private const int Max_MonitoringInterval						= 100;
		private const int Default_MonitoringInterval = 30;

		private const int Default_Baudrate = 38400;
		private const int Default_DataBits = 8;
		private const int Default_ReadTimeout = 500;
		private const int Default_WriteTimeout = 500;
		private const int Min_CommRetryCount = 0;
		private const int Default_CommRetryCount = 3;
		private const int Min_CommTimeout = 0;
		private const int Default_CommTimeout = 500;
		private const int Min_GraphRedrawInterval = 0;
		private const int Default_GraphRedrawInterval = 100;
		private const int Min_PersistenceGraphCountMax = 0;
		private const int Default_PersistenceGraphCountMax = 10;


		/// <summary>
		/// Shared instance. Object creates defaults lazily, while Load and the Object setter
		/// replace it outright, so references taken earlier keep pointing at the old instance.
		/// </summary>
		private static ApplicationSetting obj;
		public static ApplicationSetting Object
		{
			get
			{
				if (obj == null)
				{
					obj = new ApplicationSetting();
				}
				return obj;
			}
			set
			{
				obj = value;
			}
		}

		/// <summary>
		/// A null result from deserialization falls back to defaults, and Varidation runs either
		/// way, so out-of-range values from the file are repaired before anyone reads them.
		/// </summary>
		public static void Load()
		{
			obj = (ApplicationSetting)Serialize.DeserializeFromXML(GetSettingFileName(),
									typeof(ApplicationSetting), 0);
			if (obj == null)
			{
				obj = new ApplicationSetting();
			}
			obj.Varidation();
		}
		public static void Save()
		{

			// Writes the field directly, not Object, so it saves the instance that Load or Object
			// last set.
			Serialize.SerializeToXML(GetSettingFileName(),
				obj, typeof(ApplicationSetting), FileShare.None);
		}

		private static string GetSettingFileName()
		{
			// Builds LocalApplicationData\ProductName\ProductName.xml. If creating the folder
			// fails, the error is only traced and the path is still returned.
			string folderName = (Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) +
				"\\" +
				System.Windows.Forms.Application.ProductName);
			if (!Directory.Exists(folderName))
			{
				try
				{
					Directory.CreateDirectory(folderName);
				} catch(Exception ex)
				{
					System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				}
			}
			return folderName + "\\" + System.Windows.Forms.Application.ProductName + ".xml";
			
		}

		public string PortName
		{
			get;
			set;
		}
		public int BaudRate
		{
			get;
			set;
		}
		public Parity Parity
		{
			get;
			set;
		}
		public int DataBits
		{
			get;
			set;
		}
		public StopBits StopBits
		{
			get;
			set;
		}
		public Handshake Handshake
		{
			get;
			set;
		}
		public int ReadTimeout
		{
			get;
			set;
		}
		public int WriteTimeout
		{
			get;
			set;
		}
		public int CommRetryCount
		{
			get;
			set;
		}
		public int CommTimeout
		{
			get;
			set;
		}
		public double MonitoringInterval
		{
			get;
			set;
		}
		public int GraphRedrawInterval
		{
			get;
			set;
		}
		private bool thresholdVisible;
		public bool ThresholdVisible
		{
			get { return thresholdVisible; }
			set { thresholdVisible = value; OnPropertyChanged("ThresholdVisible"); }
		}
		private bool timePeriodVisible;
		public bool TimePeriodVisible
		{
			get { return timePeriodVisible; }
			set { timePeriodVisible = value; OnPropertyChanged("TimePeriodVisible"); }
		}
		public int PersistenceGraphCountMax
		{
			get;
			set;
		}
		public GraphColor PhotolepsyGraphColor
		{
			get;
			set;
		}
		public GraphColor ThreshGraphColor
		{
			get;
			set;
		}
		public GraphColor PersistenceGraphColor
		{
			get;
			set;
		}
		public GraphColor LoggingGraphColor
		{
			get;
			set;
		}
		public GraphColor LoggingGraphColor2
		{
			get;
			set;
		}
		public GraphColor LoggingGraphColor3
		{
			get;
			set;
		}
		/// <summary>
		/// Starts as an empty handler so OnPropertyChanged can invoke it without a null check;
		/// removing every subscriber still leaves the empty lambda in place.
		/// </summary>
		[XmlIgnore]
		private PropertyChangedEventHandler propertyChanged = (s, e) => { };
		/// <summary>
		/// Defaults used by Object and by Load when nothing is deserialized. XmlSerializer also
		/// calls this constructor before filling in the stored values, so properties missing from
		/// the file keep these defaults.
		/// </summary>
		public ApplicationSetting()
		{
			// シリアルポート
			PortName = "COM1";
			BaudRate = Default_Baudrate;
			Parity = Parity.Even;
			DataBits = Default_DataBits;
			StopBits = StopBits.One;
			Handshake = Handshake.None;
			ReadTimeout = Default_ReadTimeout;
			WriteTimeout = Default_WriteTimeout;

			CommRetryCount = Default_CommRetryCount;
			CommTimeout = Default_CommTimeout;

			MonitoringInterval = Default_MonitoringInterval;
			GraphRedrawInterval = Default_GraphRedrawInterval;

			ThresholdVisible = false;
			TimePeriodVisible = false;
			PersistenceGraphCountMax = Default_PersistenceGraphCountMax;

			PhotolepsyGraphColor = new GraphColor(Colors.Yellow);
			ThreshGraphColor = new GraphColor(Colors.Blue);
			PersistenceGraphColor = new GraphColor(Colors.Yellow);
			LoggingGraphColor = new GraphColor(System.Windows.Media.Colors.Orange);
			LoggingGraphColor2 = new GraphColor(System.Windows.Media.Colors.Red);
			LoggingGraphColor3 = new GraphColor(System.Windows.Media.Colors.Green);
		}



		/// <summary>
		/// 値チェック
		/// </summary>
		public void Varidation()
		{
			// Each value is tried on an unopened SerialPort, whose setters throw for out-of-range
			// values such as a non-positive BaudRate or DataBits outside 5 to 8. A rejected value
			// is reset to its default, except PortName, which is only logged.
			var serial = new SerialPort();
			try
			{
				serial.PortName = this.PortName;
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				System.Diagnostics.Trace.WriteLine(string.Format("PortName {0}", this.PortName));
			}
			try
			{
				serial.BaudRate = this.BaudRate;
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				System.Diagnostics.Trace.WriteLine(string.Format("BaudRate {0} => {1}", this.BaudRate, Default_Baudrate));
				this.BaudRate = Default_Baudrate;
			}
			try
			{
				serial.DataBits = this.DataBits;
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				System.Diagnostics.Trace.WriteLine(string.Format("DataBits {0} => {1}", this.DataBits, Default_DataBits));
				this.DataBits = Default_DataBits;
			}
			try
			{
				serial.ReadTimeout = this.ReadTimeout;
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				System.Diagnostics.Trace.WriteLine(string.Format("ReadTimeout {0} => {1}", this.ReadTimeout, Default_ReadTimeout));
				this.ReadTimeout = Default_ReadTimeout;
			}
			try
			{
				serial.WriteTimeout = this.WriteTimeout;
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("{0} {1}", ex.Message, ex.StackTrace));
				System.Diagnostics.Trace.WriteLine(string.Format("WriteTimeout {0} => {1}", this.WriteTimeout, Default_WriteTimeout));
				this.WriteTimeout = Default_WriteTimeout;
			}
			// Retry count and timeout are only checked for being negative; zero is kept.
			if (this.CommRetryCount < Min_CommRetryCount)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("CommRetryCount {0} => {1}", this.CommRetryCount, Default_CommRetryCount));
				this.CommRetryCount = Default_CommRetryCount;
			}
			if (this.CommTimeout < Min_CommTimeout)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("CommTimeout {0} => {1}", this.CommTimeout, Default_CommTimeout));
				this.CommTimeout = Default_CommTimeout;
			}

			var monint = MonitoringInterval;
			if (MonitoringInterval < Min_MonitoringInterval) { MonitoringInterval = Min_MonitoringInterval; }
			if (MonitoringInterval > Max_MonitoringInterval) { MonitoringInterval = Max_MonitoringInterval; }
			// Clamp to 30–100, then round to the nearest ten with halves going up. For example, 47
			// gives 4.7, rounded to 5, so 50; 35 gives 3.5, rounded to 4, so 40; 12 is first
			// raised to 30. The trace line is written even when nothing changed.
			MonitoringInterval = (int)Math.Round(MonitoringInterval / 10, 0, MidpointRounding.AwayFromZero) * 10;
			System.Diagnostics.Trace.WriteLine(string.Format("MonitoringInterval {0} => {1}", monint, MonitoringInterval));

			// A negative redraw interval is replaced by the default of 100; zero is kept.
			if (GraphRedrawInterval < Min_GraphRedrawInterval)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("GraphRedrawInterval {0} => {1}", GraphRedrawInterval, Min_GraphRedrawInterval));
				GraphRedrawInterval = Default_GraphRedrawInterval;
			}
			if (PersistenceGraphCountMax < Min_PersistenceGraphCountMax)
			{
				System.Diagnostics.Trace.WriteLine(string.Format("PersistenceGraphCountMax {0} => {1}", PersistenceGraphCountMax, Min_PersistenceGraphCountMax));
				this.PersistenceGraphCountMax = Default_PersistenceGraphCountMax;
			}
		}
		public GraphColor GetLoggingGraphColor(int index)
		{
			// Cycles through the three logging colors: index 4 gives 4 % 3 = 1, so
			// LoggingGraphColor2. A negative index keeps its sign under %, so -1 lands on the
			// default branch and returns LoggingGraphColor3.
			index %= 3;
			switch (index)
			{
				case 0: return LoggingGraphColor;
				case 1: return LoggingGraphColor2;
				default: return LoggingGraphColor3;
			}
		}
		public event PropertyChangedEventHandler PropertyChanged
		{
			add { propertyChanged += value; }
			remove { propertyChanged -= value; }
		}
		private void OnPropertyChanged(String name)
		{
			propertyChanged(this, new PropertyChangedEventArgs(name));
		}
	}
}
