using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace DorvoNia.Tests
{
    public class DorvoNiaTests
    {
        // Runs the built DorvoNia.exe under mono with its standard input closed.
        static string Run(params string[] args)
        {
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorvoNia.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args))
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true };
            using (var p = Process.Start(psi))
            {
                p.StandardInput.Close();
                var output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        [Fact]
        public void NoArgumentsPrintsBannerAndUsage()
        {
            var output = Run();
            Assert.Contains("Data Export v", output);
            Assert.Contains("-EXPORT", output);
            Assert.Contains("-STATS", output);
        }
    }
}
