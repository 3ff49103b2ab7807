/*
 * Installer picked up by installation tools through RunInstaller(true). It registers the service
 * to run as LocalSystem with automatic start. On uninstall it first asks a running instance to
 * stop, then lets the base installer remove it. Helper methods look for the service executable in
 * two fixed install folders and call the managed installer directly to install or uninstall it.
 * One more helper starts the service. These helpers swallow exceptions and report only through a
 * bool, or not at all.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.ServiceProcess;


namespace MaestroService
{
    using System.ComponentModel;

    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components = null;

        private ServiceProcessInstaller serviceProcessInstaller1;
        private ServiceInstaller serviceInstaller1;

        public ProjectInstaller()
        {
            InitializeComponent();
        }

        public override void Uninstall(IDictionary savedState)
        {
            // ServiceController.Stop only sends the request and is not awaited here, so the
            // service may still be shutting down when removal begins.
            StopTelvilorMaestroService();
            base.Uninstall(savedState);
        }

        private bool InstallService()
        {
            try
            {
                // The 32-bit program files folder is checked first, then the 64-bit one. If
                // neither holds the executable, the method returns false.
                var serviceAssembly = @"C:\Program Files (x86)\Telvilor Electronics\Telvilor K-Config3\MaestroService.exe";
                if (!File.Exists(serviceAssembly))
                {
                    serviceAssembly = @"C:\Program Files\Telvilor Electronics\Telvilor K-Config3\MaestroService.exe";
                }

                if (File.Exists(serviceAssembly))
                {
                    // Returns true only when the executable exists, no service with this name is
                    // registered, and InstallHelper finishes. An existing service yields false
                    // without reinstalling.
                    var isServiceExist =
                        ServiceController.GetServices().Any(s => s.ServiceName == Path.GetFileNameWithoutExtension(serviceInstaller1.ServiceName));
                    if (!isServiceExist)
                    {
                        // InstallHelper performs the installutil-style install of the given
                        // assembly, running its installers. A failure throws into the catch below
                        // and yields false.
                        ManagedInstallerClass.InstallHelper(new string[] { serviceAssembly });
                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }
            return false;
        }

        private bool UninstallService()
        {
            // This stop runs before the path and existence checks, so a running service is stopped
            // even when the executable cannot be found.
            StopTelvilorMaestroService();
            try
            {
                var serviceAssembly = @"C:\Program Files (x86)\Telvilor Electronics\Telvilor K-Config3\MaestroService.exe";
                if (!File.Exists(serviceAssembly))
                {
                    serviceAssembly = @"C:\Program Files\Telvilor Electronics\Telvilor K-Config3\MaestroService.exe";
                }

                if (File.Exists(serviceAssembly))
                {
                    var isServiceExist =
                        ServiceController.GetServices().Any(s => s.ServiceName == serviceInstaller1.ServiceName);
                    if (isServiceExist)
                    {
                        // The "/u" switch puts InstallHelper into uninstall mode for the same
                        // assembly.
                        ManagedInstallerClass.InstallHelper(new string[] { "/u", serviceAssembly });
                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }
            return false;
        }

        private void StopTelvilorMaestroService()
        {
            try
            {
                // Existence is checked first because reading Status on a controller for an
                // unregistered service throws.
                var isServiceExist = ServiceController.GetServices().Any(s => s.ServiceName == serviceInstaller1.ServiceName);
                if (isServiceExist)
                {
                    var targetService = new ServiceController
                    {
                        ServiceName = serviceInstaller1.ServiceName
                    };
                    // Only a Running service gets a stop request. Paused or pending states are
                    // left alone. The inner catch discards a refused stop.
                    if (targetService.Status == ServiceControllerStatus.Running)
                    {
                        try
                        {
                            targetService.Stop();
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void StartService()
        {
            try
            {
                // The controller is disposed after the request. Start does not wait, and a missing
                // or already running service throws into the empty catch.
                using (var targetService = new ServiceController(serviceInstaller1.ServiceName))
                {
                    targetService.Start();
                }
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
            this.serviceProcessInstaller1 = new System.ServiceProcess.ServiceProcessInstaller();
            this.serviceInstaller1 = new System.ServiceProcess.ServiceInstaller();
            // serviceProcessInstaller1
            this.serviceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
            this.serviceProcessInstaller1.Password = null;
            this.serviceProcessInstaller1.Username = null;
            // serviceInstaller1
            this.serviceInstaller1.ServiceName = "Telvilor Maestro";
            this.serviceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic;

            this.Installers.AddRange(new System.Configuration.Install.Installer[] { this.serviceProcessInstaller1, this.serviceInstaller1 });
        }
    }
}
