/*
 * Runs as a Windows service that keeps a companion server executable alive. OnStart launches the
 * executable found beside this service's assembly. A one-second timer then polls the process list
 * and relaunches the executable whenever no matching process is found. OnStop halts the timer and
 * kills the last process this service launched. Exceptions from launching, polling or killing are
 * caught and discarded, so none of them stops the service.
 */
using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;


namespace MaestroService
{
    public class MaestroService : ServiceBase
    {
        private IContainer components = null;

        /// <summary>
        /// Created in OnStart. Its Elapsed handler runs on a thread-pool thread, so the restart
        /// checks happen off the service control thread.
        /// </summary>
        private System.Timers.Timer _timer = null;

        /// <summary>
        /// Holds only the most recently started process. Each StartProcess call overwrites it, and
        /// TryKillProcess kills just this one.
        /// </summary>
        private Process _process = null;

        public MaestroService()
        {
            InitializeComponent();
        }
        
        protected override void OnStart(string[] args)
        {
            StartProcess();
            // The interval is in milliseconds, so the check runs once per second. AutoReset
            // defaults to true, so the check repeats until Stop.
            _timer = new System.Timers.Timer(1000);
            _timer.Elapsed += (o, e) => IfNeedStartProcess();
            _timer.Start();
        }
        
        protected override void OnStop()
        {
            _timer.Stop();
            // The timer is stopped first so that later ticks do not relaunch the server after it
            // has been killed.
            TryKillProcess();
        }

        private void IfNeedStartProcess()
        {
            try
            {
                // Matching is by prefix on the process name, so any process whose name begins with
                // the server's name satisfies the check. Processes with blank names are skipped.
                var r = Process.GetProcesses().Any(p => !string.IsNullOrWhiteSpace(p.ProcessName) && p.ProcessName.StartsWith("MaestroServerApplication"));
                if (!r)
                {
                    StartProcess();
                }
            }
            catch (Exception)
            {
            }
        }

        private void StartProcess()
        {
            var currentExe = typeof(MaestroService).Assembly.Location;
            // If the executable is absent, nothing starts and _process keeps its previous value.
            // The timer then retries on every tick.
            var pathToServerAppExe = Path.Combine(Path.GetDirectoryName(currentExe), "MaestroServerApplication.exe");
            try
            {
                if (File.Exists(pathToServerAppExe))
                {
                    // The working directory is set to the executable's folder, so relative paths
                    // used by the server resolve there.
                    _process = new Process
                    {
                        StartInfo =
                        {
                            WorkingDirectory = Path.GetDirectoryName(pathToServerAppExe),
                            FileName = Path.GetFileName(pathToServerAppExe)
                        }
                    };

                    _process.Start();
                }
            }
            catch
            {
            }
        }

        private void TryKillProcess()
        {
            try
            {
                // If nothing was ever started, _process is null. If the process has already
                // exited, Kill throws. Either exception is caught and ignored.
                _process.Kill();
            }
            catch
            {
            }
        }        

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "Service1";
        }
    }
}
