// Stand-in for System.ServiceProcess.ServiceController, the members ZTUpdater1 calls, over the Windows-tool
// stand-ins beside this folder: a service is one registered by its start script ($WINDOWS_TOOLS_STATE/<name>.start,
// written by scripts/start-service.sh); it is Running while the process whose id is in <name>.lock (kept by the
// service host stand-in, ServiceHost/, whose process ends once the service has stopped) is alive, else Stopped;
// Start runs "net start <name>" (stubs/windows-tools/net).
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, StartPending = 2, StopPending = 3, Running = 4, ContinuePending = 5, PausePending = 6, Paused = 7 }

    public class TimeoutException : SystemException
    {
        public TimeoutException(string message) : base(message) { }
    }

    public class ServiceController : IDisposable
    {
        static string State => Environment.GetEnvironmentVariable("WINDOWS_TOOLS_STATE") ?? "/tmp/windows-tools";

        public ServiceController(string name) { ServiceName = name; }

        public string ServiceName { get; }

        public static ServiceController[] GetServices() =>
            Directory.Exists(State)
                ? Directory.GetFiles(State, "*.start").Select(f => new ServiceController(Path.GetFileNameWithoutExtension(f))).ToArray()
                : new ServiceController[0];

        public ServiceControllerStatus Status
        {
            get
            {
                var lockFile = Path.Combine(State, ServiceName + ".lock");
                return File.Exists(lockFile) && int.TryParse(File.ReadAllText(lockFile).Trim(), out var pid) && File.Exists($"/proc/{pid}/stat")
                    ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
            }
        }

        public void Start()
        {
            using (var p = Process.Start(new ProcessStartInfo("net", $"start \"{ServiceName}\"") { UseShellExecute = false }))
            {
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException($"Cannot start service {ServiceName} on computer '.'.");
            }
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            var end = DateTime.UtcNow + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.UtcNow > end) throw new TimeoutException("Time out has expired and the operation has not been completed.");
                Thread.Sleep(250);
            }
        }

        public void Dispose() { }
    }
}
