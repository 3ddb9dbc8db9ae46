using System;
using System.Diagnostics;
using System.IO;

namespace RegistPSAPI
{
    class Program
    {
        static void Main(string[] args)
        {
            if (1 != args.Length)
            {
                Console.WriteLine("Usage: RegistPSAPI [target directory]\n");
                return;
            }
            try
            {
                Directory.SetCurrentDirectory(args[0]);

                string system32 = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86);

                foreach (var file in Directory.EnumerateFiles(args[0]))
                {
                    var write_path = system32 + Path.DirectorySeparatorChar + Path.GetFileName(file);
                    File.Copy(file, write_path, true);
                }
                Directory.SetCurrentDirectory(system32);
                var start_info = new ProcessStartInfo { FileName = "00_regist.bat", Verb = "RunAs" };
                var process = new Process { StartInfo = start_info };
                process.Start();
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
            }
        }
    }
}
