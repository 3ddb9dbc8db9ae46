/*
 * Finds an ASM300 constants.xml file and switches its PluginSupport parameter from 0 to 1 by plain
 * text replacement. GetXmlPath picks the first candidate path that exists. Main reads the whole
 * file and rewrites it only when the off form is present. It then maps each exception type to a
 * console message and waits for a key.
 */
using System;
using System.IO;
using System.Text;

namespace ChangeXMLParam
{
    class Program
    {
        private const string PROGRAMFILES = "%PROGRAMFILES(X86)%";
        private const string LOCALAPPDATA = "%LOCALAPPDATA%";
        private const string XML_DIR = "\\asm300\\aplxml\\constants.xml";
        private const string LORVOLIN_DIR = "\\Lorvolin";

        /// <summary>
        /// These strings are matched as raw text, so the value attribute must directly follow name
        /// with exactly this spacing.
        /// </summary>
        private const string PLUGINSUPPORT = "name=\"PluginSupport\"";
        private const string PLUGINSUPPORT_OFF = "name=\"PluginSupport\" value=\"0\"";
        private const string PLUGINSUPPORT_ON = "name=\"PluginSupport\" value=\"1\"";

        private const string MESSAGE_SUCCESS = "Operation succeeded.";
        private const string MESSAGE_FAILED = "Opeation failed.";
        private const string MESSAGE_ASMNOTFOUND = "ASM300 not found.";
        private const string MESSAGE_UPDATEFAILED = "Update failed.";
        private const string MESSAGE_PRMNOTFOUND = "Parameter not found.";

        static void Main(string[] args)
        {
            string result = string.Empty;

            try
            {
                string path = GetXmlPath();

                if (string.IsNullOrEmpty(path))
                {
                    throw new FileNotFoundException();
                }

                string baseTxt = string.Empty;

                using (StreamReader sr = new StreamReader(path, Encoding.UTF8))
                {
                    baseTxt = sr.ReadToEnd();
                }

                // If the name text is absent, the thrown message reaches the SystemException
                // handler and is printed as is.
                if (!baseTxt.Contains(PLUGINSUPPORT))
                {
                    throw new SystemException(MESSAGE_PRMNOTFOUND);
                }

                // If the value is already 1, or is any other text, nothing is written and the run
                // still reports success.
                if (baseTxt.Contains(PLUGINSUPPORT_OFF))
                {
                    baseTxt = baseTxt.Replace(PLUGINSUPPORT_OFF, PLUGINSUPPORT_ON);

                    // Passing false overwrites the file rather than appending, so the replaced
                    // text becomes the whole content.
                    using (StreamWriter sr = new StreamWriter(path, false, Encoding.UTF8))
                    {
                        sr.Write(baseTxt);
                    }
                }
                
                result = MESSAGE_SUCCESS;
            }
            catch (FileNotFoundException)
            {
                result = MESSAGE_ASMNOTFOUND;
            }
            catch (IOException)
            {
                result = MESSAGE_UPDATEFAILED;
            }
            catch (UnauthorizedAccessException)
            {
                result = MESSAGE_UPDATEFAILED;
            }
            catch (SystemException ex)
            {
                result = ex.Message;
            }
            catch (Exception)
            {
                result = MESSAGE_FAILED;
            }

            Console.WriteLine(result);
            Console.WriteLine("Press the key to exit.");
            Console.ReadKey();
        }

        /// <summary>
        /// Checks Program Files (x86) with and then without the Lorvolin folder, then LOCALAPPDATA
        /// the same way, and returns the first existing file. If none exists it returns an empty
        /// string, which Main reports as not found.
        /// </summary>
        private static string GetXmlPath()
        {
            string programFiles = Environment.ExpandEnvironmentVariables(PROGRAMFILES);
            string localUser = Environment.ExpandEnvironmentVariables(LOCALAPPDATA);

            string fullPath = programFiles + LORVOLIN_DIR + XML_DIR;
            if (File.Exists(fullPath))
            {
                return fullPath;
            }

            string shortPath = programFiles + XML_DIR;
            if (File.Exists(shortPath))
            {
                return shortPath;
            }

            string localFullPath = localUser + LORVOLIN_DIR + XML_DIR;
            if (File.Exists(localFullPath))
            {
                return localFullPath;
            }

            string localShortPath = localUser + XML_DIR;
            if (File.Exists(localShortPath))
            {
                return localShortPath;
            }

            return string.Empty;
        }
    }
}
