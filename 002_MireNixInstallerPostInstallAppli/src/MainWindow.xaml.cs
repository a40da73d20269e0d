/*
 * Starts a Windows service named in app settings, without showing any UI, once the window loads.
 * If that service exists and is stopped, it is started and given up to one minute to reach
 * Running. Each step and any failure goes to the console and to the event log under a configured
 * source. The window closes after this background work ends.
 */
using System;
using System.Diagnostics;
using System.ServiceProcess;
using System.Configuration;
using System.Threading.Tasks;
using System.Windows;
using System.Linq;

namespace MireNix.Installer.PostInstallApplication
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        public MainWindow()
        {
            InitializeComponent();
        }

        private void StartServices()
        {
            string logSource = ConfigurationManager.AppSettings["LogSource"];
            string serviceName = ConfigurationManager.AppSettings["ServiceName"];

            ServiceController rpaCentralService = ServiceController
                .GetServices()
                .FirstOrDefault(s => s.ServiceName == serviceName);

            // Returns without logging anything when the service is absent or in any state other
            // than Stopped, such as Running or StartPending.
            if (rpaCentralService == null || rpaCentralService.Status != ServiceControllerStatus.Stopped) return;

            LogMessage(logSource, "RPA Central service installed. ", EventLogEntryType.Information);

            try
            {
                LogMessage(logSource, "Starting RPA Central service... ", EventLogEntryType.Information);
                rpaCentralService.Start();
                // If the service does not reach Running within one minute, this throws a timeout
                // exception, which the catch block logs as an error.
                rpaCentralService.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 1, 0));
                LogMessage(logSource, "RPA Central service started successfully", EventLogEntryType.SuccessAudit);
            }
            catch (Exception e)
            {
                LogMessage(logSource, $"Error on starting the service: {e.Message}", EventLogEntryType.Error);
            }
            finally
            {
                // Runs on both success and failure, so the controller is always closed.
                rpaCentralService.Close();
            }
        }

        private static void LogMessage(string logSource, string message, EventLogEntryType messageType)
        {
            Console.WriteLine(message);
            // Every entry uses event ID 1000 and category 1.
            EventLog.WriteEntry(logSource, message, messageType, 1000, (short)1);
        }

        /// <summary>
        /// Window_Loaded
        /// </summary>
        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Hide();
            // Running the work on the thread pool keeps the wait of up to one minute off the UI
            // thread, and Close runs only after it finishes.
            await Task.Run(
                () => { StartServices(); });
            Close();
        }
    }
}
