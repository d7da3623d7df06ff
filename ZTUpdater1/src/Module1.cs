/*
 * Runs as a console updater that takes two arguments, the path of the current installer package
 * and the path of a new one. It waits for the service's process to exit, killing it if needed,
 * installs the new package silently through msiexec, and on success moves the new package over the
 * old path. If the install fails and the service has vanished, the old package is reinstalled. The
 * finally block then tries to get the service running. Every step appends a timestamped line to a
 * log in the install folder, and that log is deleted at each start.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace ZTUpdater1
{
    [StandardModule]
    internal sealed class Module1
    {
        // The installed service is "VelbeDexService" but runs as the process
        // "BrineVio" (service executable name).
        private const string ZtServiceName = "VelbeDexService";

        private const string ZtProcessName = "BrineVio";

        private const int MsiSuccess = 0;

        /// <summary>
        /// Treated the same as success, because every msiexec call passes REBOOT=ReallySuppress, so
        /// the reboot is held off.
        /// </summary>
        private const int MsiSuccessRebootRequired = 3010;

        private const int MsiAnotherInstallInProgress = 1618;

        /// <summary>
        /// Set from the first user argument; it is the restore source and the target the new
        /// package is moved onto.
        /// </summary>
        private static string _msiPath;

        private static string _msiPathNew;

        /// <summary>
        /// Prefix on every failure line, so searching the log for it finds all failures.
        /// </summary>
        private const string FailedMarker = "UPDATE FAILED";

        private static readonly string _slInstallPath = System.IO.Path.Combine(
            ZTUpdater1.My.MyProject.Computer.FileSystem.SpecialDirectories.ProgramFiles,
            "Ixmenex");

        /// <summary>
        /// Must stay below _slInstallPath, since static initializers run in textual order and
        /// Path.Combine would throw on a null folder.
        /// </summary>
        private static readonly string _logFilename = Path.Combine(_slInstallPath, "ZTUpdaterLog.txt");

        [STAThread]
        public static void Main()
        {
            // Runs before any WriteToLog, so the log holds only this run.
            if (File.Exists(_logFilename))
                File.Delete(_logFilename);
            string[] commandLineArgs = Environment.GetCommandLineArgs();
            List<string> stringList = new List<string>();
            stringList.Add("args:");
            // GetCommandLineArgs includes the program path at index 0; for ["upd.exe", "a.msi",
            // "b.msi"] lastIndex is 2 and three numbered lines are logged.
            int lastIndex = checked(commandLineArgs.Length - 1);
            for (int index = 0; index <= lastIndex; ++index)
                stringList.Add(string.Format("{0}{1} {2}", "\r\n", index, commandLineArgs[index]));
            WriteToLog(string.Join("", stringList));
            try
            {
                // A wrong argument count skips the install, but the finally block still tries to
                // start the service.
                if (commandLineArgs.Length != 3)
                {
                    WriteToLog(string.Format("{0}: args.length <> 3", FailedMarker));
                }
                else
                {
                    _msiPath = commandLineArgs[1];
                    _msiPathNew = commandLineArgs[2];
                    // The install starts only after the wait has returned and any surviving
                    // processes were killed.
                    WaitForServiceProcessToExit();
                    MainEvent();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                WriteToLog(string.Format("{0}: {1}", FailedMarker, ex));
                ProjectData.ClearProjectError();
            }
            finally
            {
                // Runs after success, failure or exception; EnsureServiceRunning catches its own
                // errors, so "Completed" is still written.
                EnsureServiceRunning();
                WriteToLog("Completed");
            }
        }

        // Waits for the service process to exit on its own and only force
        // kills it if it is still alive after a grace period.
        private static void WaitForServiceProcessToExit()
        {
            int waitedSeconds = 0;
            // Polls once a second for at most 120 checks; if the process is already gone,
            // waitedSeconds stays 0.
            while (ZtServiceProcesses().Length > 0 && waitedSeconds < 120)
            {
                Thread.Sleep(1000);
                waitedSeconds = checked(waitedSeconds + 1);
            }

            // Queried again because processes may have exited since the last check.
            Process[] remaining = ZtServiceProcesses();
            WriteToLog(string.Format("ZT Service Process Count after {0}s: {1}", waitedSeconds, remaining.Length));
            foreach (Process process in remaining)
            {
                try
                {
                    WriteToLog(string.Format("Killing lingering service process {0}", process.Id));
                    process.Kill();
                    // Waits up to 30 seconds per killed process; a failed kill is logged and the
                    // loop moves on.
                    process.WaitForExit(30000);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    WriteToLog(string.Format("Error killing process {0}: {1}", process.Id, ex.Message));
                    ProjectData.ClearProjectError();
                }
            }
        }

        private static Process[] ZtServiceProcesses()
        {
            // Matches by executable name, so any process with that name counts, not only the
            // service's.
            return Process.GetProcessesByName(ZtProcessName);
        }

        private static void MainEvent()
        {
            int exitCode = RunMsiExec(string.Format("/i \"{0}\"", _msiPathNew), "ZTSetup-NewLog.txt");
            if (exitCode == MsiSuccess || exitCode == MsiSuccessRebootRequired)
            {
                WriteToLog("Installed");
                // Only reached on success, so after a failure the old package is still at _msiPath
                // for the restore below.
                ReplaceMsi();
                return;
            }

            WriteToLog(string.Format("{0}: installing '{1}' returned {2}. See ZTSetup-NewLog.txt", FailedMarker, _msiPathNew, exitCode));
            // If the install failed and the service is no longer installed, put the
            // previous version back so the machine is not left without the service.
            if (!ServiceIsInstalled() && File.Exists(_msiPath))
            {
                WriteToLog("Service no longer installed - reinstalling the previous version");
                int restoreExitCode = RunMsiExec(string.Format("/i \"{0}\"", _msiPath), "ZTSetup-RestoreLog.txt");
                WriteToLog(string.Format("Reinstall of previous version returned {0}", restoreExitCode));
            }
        }

        private static int RunMsiExec(string firstArg, string logName)
        {
            // For firstArg /i "C:\p\new.msi" this gives a silent (/qn) install with a verbose
            // extended log in the install folder and no automatic reboot.
            string arguments = string.Format("{0} /qn /lv*x \"{1}\" REBOOT=ReallySuppress", firstArg, Path.Combine(_slInstallPath, logName));
            int exitCode = -1;
            // Only 1618 causes a retry. If every attempt returns 1618, the fifth attempt still
            // sleeps 60 seconds before the loop ends, so that is five minutes of pauses before
            // 1618 is returned.
            int attempt = 1;
            do
            {
                WriteToLog(string.Format("msiexec {0} (attempt {1})", arguments, attempt));
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.WorkingDirectory = Environment.SystemDirectory;
                startInfo.FileName = "msiexec.exe";
                startInfo.Arguments = arguments;
                startInfo.UseShellExecute = false;
                using (Process process = Process.Start(startInfo))
                {
                    // No timeout; a hung msiexec blocks the updater here.
                    process.WaitForExit();
                    exitCode = process.ExitCode;
                }

                WriteToLog(string.Format("msiexec exit code {0}", exitCode));
                if (exitCode != MsiAnotherInstallInProgress)
                    break;
                Thread.Sleep(60000);
                attempt = checked(attempt + 1);
            } while (attempt <= 5);

            return exitCode;
        }

        private static void ReplaceMsi()
        {
            try
            {
                WriteToLog(string.Format("Replacing '{0}' with '{1}'", _msiPath, _msiPathNew));
                // The old file is deleted first because File.Move throws when the destination
                // exists. Errors are logged and swallowed, so the install still counts as done.
                if (File.Exists(_msiPath))
                    File.Delete(_msiPath);
                File.Move(_msiPathNew, _msiPath);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                WriteToLog(string.Format("Error replacing msi: {0}", ex.Message));
                ProjectData.ClearProjectError();
            }
        }

        private static bool ServiceIsInstalled()
        {
            ServiceController[] services = ServiceController.GetServices();
            // Binary, case-sensitive comparison against the exact service name.
            return services.Any(s => Operators.CompareString(s.ServiceName, ZtServiceName, false) == 0);
        }

        private static void EnsureServiceRunning()
        {
            try
            {
                if (!ServiceIsInstalled())
                {
                    WriteToLog(string.Format("{0}: service '{1}' is not installed", FailedMarker, ZtServiceName));
                    return;
                }

                using (ServiceController controller = new ServiceController(ZtServiceName))
                {
                    // A service that is stopping gets up to 60 seconds to stop. Only the Stopped
                    // state triggers Start, so a Paused service is never started and the Running
                    // wait below times out.
                    if (controller.Status == ServiceControllerStatus.StopPending)
                        controller.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(60.0));
                    if (controller.Status == ServiceControllerStatus.Stopped)
                    {
                        WriteToLog("Starting service");
                        controller.Start();
                    }

                    // A timeout here throws, and the catch below logs it as a failure.
                    controller.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(60.0));
                    WriteToLog(string.Format("Service status: {0}", controller.Status));
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                WriteToLog(string.Format("{0}: could not start service: {1}", FailedMarker, ex.Message));
                ProjectData.ClearProjectError();
            }
        }

        public static void WriteToLog(string text)
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.Append(DateAndTime.Now);
            stringBuilder.Append(" - ");
            stringBuilder.Append(text);
            // Opening in append mode for each entry puts every line on disk before the next step,
            // even if the process later dies.
            using (StreamWriter streamWriter = new StreamWriter(_logFilename, true))
            {
                streamWriter.WriteLine(stringBuilder.ToString());
                streamWriter.Flush();
                streamWriter.Close();
            }

            // The console copy lacks the timestamp.
            Console.WriteLine(text);
        }
    }
}
