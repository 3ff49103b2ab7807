/*
 * Runs the service's non-public start and stop methods through reflection and watches the
 * machine's process list for servers whose name has a fixed prefix. The test starts the service
 * and kills the one server it finds. It then expects a new server with a different id, and expects
 * no server to be left after stopping. Sleeps give the service time to react.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace CSharp.Tests
{
    public class MaestroServiceTests
    {
        /// <summary>
        /// This matches every process on the machine, so a server started outside the test would
        /// make the Single checks fail.
        /// </summary>
        static Process[] Servers() =>
            Process.GetProcesses().Where(p => p.ProcessName.StartsWith("MaestroServerApplication")).ToArray();

        /// <summary>
        /// GetMethod returns null for a missing name, and exceptions thrown inside the invoked
        /// method arrive wrapped in TargetInvocationException.
        /// </summary>
        static void Call(object service, string name, params object[] args) =>
            service.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);

        // The server process that the service started last.
        static Process Started(object service) =>
            (Process)service.GetType().GetField("_process", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(service);

        [Fact]
        public void StartKeepsServerRunningAndStopEndsIt()
        {
            var service = new MaestroService.MaestroService();
            var started = new List<Process>();
            try
            {
                // The string array is wrapped in object[] so that it is passed as OnStart's single
                // argument rather than spread as params.
                Call(service, "OnStart", new object[] { new string[0] });
                Thread.Sleep(1500);
                started.Add(Started(service));
                var first = Servers();
                Assert.Single(first);

                first[0].Kill();
                first[0].WaitForExit();
                Thread.Sleep(2500);
                started.Add(Started(service));
                var second = Servers();
                Assert.Single(second);
                // A different id shows that a fresh process replaced the killed one.
                Assert.NotEqual(first[0].Id, second[0].Id);

                Call(service, "OnStop");
                Thread.Sleep(2500);
                Assert.Empty(Servers());
            }
            finally
            {
                // Stops the service even when an assertion failed, then kills any recorded server
                // still running.
                Call(service, "OnStop");
                foreach (var p in started.Where(p => p != null && !p.HasExited)) p.Kill();
            }
        }
    }
}
