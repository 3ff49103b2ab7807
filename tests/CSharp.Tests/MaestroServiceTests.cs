using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace CSharp.Tests
{
    public class MaestroServiceTests
    {
        static Process[] Servers() =>
            Process.GetProcesses().Where(p => p.ProcessName.StartsWith("MaestroServerApplication")).ToArray();

        static void Call(object service, string name, params object[] args) =>
            service.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);

        [Fact]
        public void StartKeepsServerRunningAndStopEndsIt()
        {
            var service = new MaestroService.MaestroService();
            try
            {
                Call(service, "OnStart", new object[] { new string[0] });
                Thread.Sleep(1500);
                var first = Servers();
                Assert.Single(first);

                first[0].Kill();
                first[0].WaitForExit();
                Thread.Sleep(2500);
                var second = Servers();
                Assert.Single(second);
                Assert.NotEqual(first[0].Id, second[0].Id);

                Call(service, "OnStop");
                Thread.Sleep(2500);
                Assert.Empty(Servers());
            }
            finally
            {
                foreach (var p in Servers()) p.Kill();
            }
        }
    }
}
