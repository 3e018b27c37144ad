/*
 * Code-behind for the main window. The constructor loads settings, makes the window its own
 * binding source and hands a new Sensor to the graph panel. On load it sets up the USB interface
 * and asks for a COM port, enabling the sensor only when a port is chosen. Button handlers forward
 * to the Sensor's monitor, logging and persistence methods, and communication errors from the
 * sensor become message boxes. Closing shuts down the panel, the sensor and the USB interface,
 * then saves settings.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using GraphControlTool.GraphControl;
using System.IO.Ports;
using System.Threading;
using System.ComponentModel;
using SensorMonitorTool.Models;
using SensorMonitorTool.Modules;

namespace SensorMonitorTool.Views
{
    /// <summary>
    /// MainWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        IOLinkUSBIF iolink = null;

        public Sensor Sensor { get; set; }

        public MainWindow()
        {
            // Settings are loaded first, before any control or the Sensor is created.
            ApplicationSetting.Load();

            InitializeComponent();

            // The window is its own DataContext. Sensor is assigned after that, so
            // OnPropertyChanged("Sensor") makes the bindings read the new instance.
            this.DataContext = this;


            this.Sensor = new Sensor();
            OnPropertyChanged("Sensor");
            this.Sensor.CommunicationFailed += Sensor_CommunicationFailed;
            this.graphPanel.Init(this.Sensor);
            
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // USBI/F初期化
            iolink = new IOLinkUSBIF();
            // A failed Initialize shows no message and the port dialog still opens. Only a failed
            // switch to transparent mode after a successful Initialize is reported.
            if (iolink.Initialize())
            {
                if (!iolink.SetTransparentMode())
                {
                        MessageBox.Show(SensorMonitorTool.Properties.Resources.MainWindow_Message_002, SensorMonitorTool.Properties.Resources.MessageBox_Caption_002, MessageBoxButton.OK);
                }
            }

            // ポート選択
            ComPortSelectWindow portWindow = new ComPortSelectWindow();
            portWindow.Owner = this;
            var dialogResult = portWindow.ShowDialog();

            // True only when the dialog returned true. A false or null result leaves the sensor
            // disabled.
            if (dialogResult.GetValueOrDefault() && dialogResult.HasValue)
            {
                // The chosen port goes into the settings before Sensor.Init and is saved with the
                // rest when the window closes.
                ApplicationSetting.Object.PortName = portWindow.SelectedPort;


                this.Sensor.Init();
                this.Sensor.IsEnabled = true;

            }
            else
            {
                this.Sensor.IsEnabled = false;
            }


          
        }





        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The graph panel is disposed before the Sensor it was initialised with.
            this.graphPanel.Dispose();

            //開いてるポートを閉じておく
            if (Sensor != null)
            {
                Sensor.MonitorStop();
                Sensor.Dispose();
                Sensor = null;
            }

            // iolink is created only in Window_Loaded. Terminating it comes before the final
            // settings save.
            if (iolink != null)
            {
                iolink.Terminate();
            }


            //終了のタイミングで設定ファイル保存
            ApplicationSetting.Save();
        }



        private void PersistenceStart_Click(object sender, RoutedEventArgs e)
        {
            // Passes the graph panel's current Duration to the sensor.
            Sensor.PersistenceStart(graphPanel.Duration);
        }

        private void PersistenceStop_Click(object sender, RoutedEventArgs e)
        {
            Sensor.PersistenceStop();
        }

        private void LoggingStart_Click(object sender, RoutedEventArgs e)
        {
            Sensor.LoggingStart();
        }

        private void LoggingStop_Click(object sender, RoutedEventArgs e)
        {
            Sensor.LoggingStop();
        }





        private void Connect_Click(object sender, RoutedEventArgs e)
        {
            // A false result from MonitorStart is the only failure this handler reports.
            bool result = Sensor.MonitorStart();
            if(!result) MessageBox.Show(SensorMonitorTool.Properties.Resources.MainWindow_Message_001, SensorMonitorTool.Properties.Resources.MessageBox_Caption_002, MessageBoxButton.OK);
        }

        private void Disconnect_Click(object sender, RoutedEventArgs e)
        {
            Sensor.MonitorStop();
        }
        
        private void Clear_Click(object sender, RoutedEventArgs e)
        {
            Sensor.LoggingClear();
        }

        private void Sensor_CommunicationFailed(object sender, SensorCommunicationEventArgs e)
        {

            // Every branch below replaces this initial text, and unlisted error kinds get
            // MessageBox_Message_005.
            var message = "error";

            switch (e.Error)
            {
                case CommunicationErrorType.Timeout:
                    message = SensorMonitorTool.Properties.Resources.MessageBox_Message_001;
                    break;
                case CommunicationErrorType.CheckSumError:
                    message = SensorMonitorTool.Properties.Resources.MessageBox_Message_002;
                    break;
                case CommunicationErrorType.ResponseError:
                    message = SensorMonitorTool.Properties.Resources.MessageBox_Message_003;
                    break;
                case CommunicationErrorType.InvalidData:
                    message = SensorMonitorTool.Properties.Resources.MessageBox_Message_004;
                    break;
                default:
                    message = SensorMonitorTool.Properties.Resources.MessageBox_Message_005;
                    break;
            }

            MessageBox.Show(message, SensorMonitorTool.Properties.Resources.MessageBox_Caption_002, MessageBoxButton.OK);
          
        }

        #region INotifyPropertyChanged メンバ

        /// <summary>
        /// Starts with an empty handler so OnPropertyChanged can raise it without a null check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = new PropertyChangedEventHandler((s, e) => { });

        private void OnPropertyChanged(String name)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(name));
        }



        #endregion

  


    
    }
}
