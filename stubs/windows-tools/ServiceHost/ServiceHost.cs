// Stand-in for the Windows service control manager as it runs a service process, used by scripts/start-service.sh
// (under mono, copied there to the service exe's name): ServiceHost.StandIn.exe <service name> <service.exe>
// Like mono-service it runs the exe in its own application domain (its folder as base, its .config as configuration),
// takes the services its Main hands to ServiceBase.Run, starts the named one (OnStart) and keeps this process's id in
// $WINDOWS_TOOLS_STATE/<name>.lock while it runs. Unlike mono-service, and as on Windows, the service gets the stop
// event that ServiceBase.Stop sets: OnStop runs once, when the service stops itself (ServiceBase.Stop) or is asked
// to stop (SIGTERM, Ctrl-C); then the lock file is removed and the process ends.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;

namespace WindowsTools
{
    public class ServiceHost : MarshalByRefObject
    {
        const BindingFlags Hidden = BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;

        static int Main(string[] args)
        {
            string name = args[0], exe = Path.GetFullPath(args[1]);
            var lockFile = Path.Combine(Environment.GetEnvironmentVariable("WINDOWS_TOOLS_STATE") ?? "/tmp/windows-tools", name + ".lock");
            using (var w = new StreamWriter(new FileStream(lockFile, FileMode.CreateNew))) w.WriteLine(Process.GetCurrentProcess().Id);
            try
            {
                var domain = AppDomain.CreateDomain(name, null, new AppDomainSetup
                {
                    ApplicationBase = Path.GetDirectoryName(exe), ConfigurationFile = exe + ".config", ApplicationName = Path.GetFileName(exe)
                });
                var host = (ServiceHost)domain.CreateInstanceFromAndUnwrap(typeof(ServiceHost).Assembly.Location, typeof(ServiceHost).FullName);
                host.Run(name, exe);
            }
            finally { File.Delete(lockFile); }
            return 0;
        }

        string _name;

        // In the service's domain: its Main's ServiceBase.Run comes to RunServices.
        public void Run(string name, string exe)
        {
            _name = name;
            var hook = typeof(ServiceBase).GetField("RunService", Hidden);
            hook.SetValue(null, Delegate.CreateDelegate(hook.FieldType, this, nameof(RunServices)));
            AppDomain.CurrentDomain.ExecuteAssembly(exe);
        }

        void RunServices(ServiceBase[] services)
        {
            var service = services.Single(s => s.ServiceName == _name);
            var stop = new ManualResetEvent(false);
            typeof(ServiceBase).GetField("stop_event", Hidden).SetValue(service, stop);
            new Thread(() =>
            {
                UnixSignal.WaitAny(new[] { new UnixSignal(Signum.SIGTERM), new UnixSignal(Signum.SIGINT) });
                service.Stop();
            }) { IsBackground = true }.Start();
            typeof(ServiceBase).GetMethod("OnStart", Hidden).Invoke(service, new object[] { new string[0] });
            stop.WaitOne();
            typeof(ServiceBase).GetMethod("OnStop", Hidden).Invoke(service, null);
        }
    }
}
