using System.Reflection;
using System.Threading;
using System.Windows;
using SensorMonitorTool.Views;

namespace SensorMonitorTool
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        private const string MUTEX_NAME = "SensorMonitorTool";

        /// <summary>
        /// App Mutex
        /// </summary>
        private Mutex mutex;

        /// <summary>
        /// Program Bootup
        /// </summary>
        /// <param name="e"></param>
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            // Confirm of Allowable to login multi-copy
            if (IsBootable() == true)
            {
                //Call Main Window
                var window = new MainWindow();
                window.Show();
            }
            else
            {
                Current.Shutdown();
            }
        }

        protected override void OnExit(ExitEventArgs e)
        {
            if (mutex != null)
            {
                mutex.Close();
                mutex = null;
            }

            base.OnExit(e);
        }

        /// <summary>
        /// Confirm of Allowable to login multi-copy
        /// </summary>
        /// <returns></returns>
        private bool IsBootable()
        {
            Assembly executingAssembly = Assembly.GetExecutingAssembly();
            this.mutex = new Mutex(false, executingAssembly.GetName().Name);
            if (!this.mutex.WaitOne(0, false))
            {
                MessageBox.Show(SensorMonitorTool.Properties.Resources.App_Message_001, SensorMonitorTool.Properties.Resources.MessageBox_Caption_001, MessageBoxButton.OK);
                return false;
            }
            return true;
        }
    }
}
