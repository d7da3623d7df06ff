/*
 * Runs ZTUpdater1.exe under mono with one argument instead of three, then checks that its log
 * records the failed update and then Completed.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace CsTests
{
    public class ZTUpdater1Tests
    {
        [Fact]
        public void WrongArgumentCountIsLoggedAsFailedUpdate()
        {
            // The updater logs under <Program Files>/Ixmenex, its installation folder.
            var dir = Path.Combine(Microsoft.VisualBasic.FileIO.SpecialDirectories.ProgramFiles, "Ixmenex");
            Directory.CreateDirectory(dir);
            var exe = Path.Combine(Path.GetDirectoryName(typeof(ZTUpdater1Tests).Assembly.Location), "ZTUpdater1.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" only-one-argument") { UseShellExecute = false };
            // The wait is capped at 60 seconds, so a hung updater fails the test instead of
            // blocking the run.
            using (var p = Process.Start(psi)) { Assert.True(p.WaitForExit(60000)); }
            var log = File.ReadAllText(Path.Combine(dir, "ZTUpdaterLog.txt"));
            Assert.Contains("UPDATE FAILED: args.length <> 3", log);
            Assert.Contains("Completed", log);
        }
    }
}
