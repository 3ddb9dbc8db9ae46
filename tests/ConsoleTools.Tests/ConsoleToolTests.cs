using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace ConsoleTools.Tests
{
    /// <summary>Runs each console tool under Mono the way a user starts it.</summary>
    public class ConsoleToolTests : IDisposable
    {
        private readonly string work = Path.Combine(Path.GetTempPath(), "ConsoleToolTests-" + Guid.NewGuid().ToString("N"));

        public ConsoleToolTests() { Directory.CreateDirectory(work); }

        public void Dispose() { Directory.Delete(work, true); }

        private static string Tool(string part, string name)
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "MultiAIPlugins.sln"))) dir = dir.Parent;
            var config = AppDomain.CurrentDomain.BaseDirectory.Contains("/Release/") ? "Release" : "Debug";
            return Path.Combine(dir.FullName, part, "src", "bin", config, "net48", name + ".exe");
        }

        private static string Run(string exe, string args, params (string, string)[] env)
        {
            var info = new ProcessStartInfo("mono", "\"" + exe + "\" " + args)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true
            };
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            foreach (var (key, value) in env) info.EnvironmentVariables[key] = value;
            using (var process = Process.Start(info))
            {
                try { process.StandardInput.WriteLine(); process.StandardInput.Close(); }
                catch (IOException) { } // a tool that ends without waiting for a key has closed its input
                var output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return output;
            }
        }

        private string Constants(string folder, string value)
        {
            var dir = Path.Combine(work, folder);
            Directory.CreateDirectory(dir);
            var file = Path.Combine(dir, "constants.xml");
            File.WriteAllText(file, "<constants><param name=\"PluginSupport\" value=\"" + value + "\"/></constants>");
            return file;
        }

        [Fact]
        public void RegistPSAPI_WithoutArgument_PrintsUsage()
        {
            Assert.StartsWith("Usage: RegistPSAPI [target directory]", Run(Tool("001_RegistPSAPI", "RegistPSAPI"), ""));
        }

        [Fact]
        public void ChangeXMLParamOff_TurnsPluginSupportOff_OrReportsMissingHost()
        {
            var file = Constants("aplxml", "1");
            var tool = Tool("002_ChangeXMLParam", "ChangeXMLParamOff");
            Assert.Contains("Operation succeeded.", Run(tool, "\"" + work + "\""));
            Assert.Contains("name=\"PluginSupport\" value=\"0\"", File.ReadAllText(file));

            Assert.Contains("ASM300 not found.", Run(tool, "\"" + Path.Combine(work, "none") + "\""));
        }

        [Fact]
        public void ChangeXMLParamOn_TurnsPluginSupportOn_OrReportsMissingParameter()
        {
            var file = Constants(Path.Combine("asm300", "aplxml"), "0");
            var tool = Tool("003_ChangeXMLParam", "ChangeXMLParamOn");
            Assert.Contains("Operation succeeded.", Run(tool, "", ("PROGRAMFILES(X86)", work)));
            Assert.Contains("name=\"PluginSupport\" value=\"1\"", File.ReadAllText(file));

            File.WriteAllText(file, "<constants><param name=\"Other\" value=\"0\"/></constants>");
            Assert.Contains("Parameter not found.", Run(tool, "", ("LOCALAPPDATA", work), ("PROGRAMFILES(X86)", Path.Combine(work, "none"))));
        }
    }
}
