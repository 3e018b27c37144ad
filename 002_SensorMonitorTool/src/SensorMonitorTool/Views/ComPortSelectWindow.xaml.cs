/*
 * Dialog that lists the serial port names and lets the user pick one. It serves as its own
 * DataContext, so bindings reach PortList and SelectedPort, whose setter raises PropertyChanged.
 * The list is rebuilt from SerialPort.GetPortNames when the window loads and on each refresh. OK
 * sets DialogResult true only when a port is selected; Cancel sets it false. After the native
 * window is created, the system menu style bit is cleared from its style.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO.Ports;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Collections.ObjectModel;
using SensorMonitorTool.Modules;

namespace SensorMonitorTool.Views
{
    public partial class ComPortSelectWindow : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Index passed to GetWindowLong and SetWindowLong to reach the window style value.
        /// </summary>
        private const int GWL_STYLE = -16;
        /// <summary>
        /// Style bit for the title-bar system menu; clearing it also removes the title-bar close
        /// button.
        /// </summary>
        private const int WS_SYSMENU = 0x80000;

        private ObservableCollection<string> portList = new ObservableCollection<string>();
        public ObservableCollection<string> PortList
        {
            get { return portList; }
        }

        private string selectedPort;
        public string SelectedPort
        {
            get { return selectedPort; }
            set { selectedPort = value; OnPropertyChanged("SelectedPort"); }
        }
        
        public ComPortSelectWindow()
        {
            InitializeComponent();
            this.DataContext = this;
        }

        /// <summary>
        /// The style edit needs the native handle, which exists once OnSourceInitialized runs but
        /// not yet in the constructor.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            var hwnd = new WindowInteropHelper(this).Handle;
            var value = GetWindowLong(hwnd, GWL_STYLE);
            value &= ~WS_SYSMENU;
            SetWindowLong(hwnd, GWL_STYLE, value);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            UpdatePortList();

        }

        private void Refresh_Click(object sender, RoutedEventArgs e)
        {
            UpdatePortList();
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            // With nothing selected the click is ignored and the dialog stays open.
            if (String.IsNullOrEmpty(SelectedPort))
            {
                return;
            }

            // Setting DialogResult closes a window shown with ShowDialog and becomes that call's
            // return value.
            DialogResult = true;
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void UpdatePortList()
        {
            // Clearing first drops ports that have disappeared, so the list always matches the
            // current scan.
            PortList.Clear();
            PortList.AddRange(SerialPort.GetPortNames());
        }

        #region INotifyPropertyChanged 成員

        /// <summary>
        /// The empty delegate lets OnPropertyChanged raise the event without checking for null.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        private void OnPropertyChanged(string name)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(name));
        }

        #endregion

        [DllImport("user32.dll", EntryPoint = "GetWindowLong")]
        private static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll", EntryPoint = "SetWindowLong")]
        private static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);
    }
}
