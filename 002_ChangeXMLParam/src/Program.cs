/*
 * Turns off a plug-in support flag in one or more constants.xml files. Main builds the list of
 * target paths, either from a root directory given as the first argument or from GetXmlPath's
 * probe of six install locations, and hands each path to ChangeXMLparam. ChangeXMLparam returns an
 * empty string on success or a message prefixed with the path, and Main keeps only the non-empty
 * ones. The console then shows either the single success line or every collected message, and
 * waits for a key.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;

namespace ChangeXMLParam
{
    class Program
    {
        /// <summary>
        /// GetXmlPath expands these three roots and joins each with both LORVOLIN_DIR and
        /// GARSAVIK_DIR, giving six candidate files.
        /// </summary>
        private const string PROGRAMFILES    = "%PROGRAMW6432%";
        private const string PROGRAMFILESx86 = "%PROGRAMFILES(X86)%";
        private const string LOCALAPPDATA    = @"%LOCALAPPDATA%";
        private const string XML_DIR = @"\aplxml\constants.xml";
        private const string LORVOLIN_DIR = @"\Panasonic\asm300\aplxml\constants.xml";
        private const string GARSAVIK_DIR = @"\i-PRO\asm300\aplxml\constants.xml";
        /// <summary>
        /// PLUGINSUPPORT only proves the parameter exists; the ON and OFF strings must match the
        /// file text exactly, including single spaces and double quotes, before anything is
        /// rewritten.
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
            // Holds per-file error messages; MESSAGE_SUCCESS is printed only if this stays empty.
            List<string> result = new List<string>();

            try
            {
                List<string> xmlFilePass = new List<string>();
                if(args.Length != 0)
                {
                    // An explicit root skips probing: for args[0] = C:\Root the target is
                    // C:\Root\aplxml\constants.xml. Any further arguments are ignored.
                    if(!File.Exists(args[0] + XML_DIR))
                    {
                        throw new FileNotFoundException();
                    }
                    xmlFilePass.Add(args[0] + XML_DIR);
                }
                else
                {
                    xmlFilePass = GetXmlPath();
                }

                int XmlPassCount = xmlFilePass.Count;
                // Reached only when no argument was given and none of the candidates exists, so it
                // reports the same message as a missing explicit path.
                if(XmlPassCount.Equals(0))
                {
                    throw new FileNotFoundException();
                }

                foreach(var str in xmlFilePass)
                {
                    // ChangeXMLparam catches its own exceptions, so one failing file does not stop
                    // the remaining ones.
                    var errorMessage = ChangeXMLparam(str);
                    if(!string.IsNullOrEmpty(errorMessage))
                    {
                        result.Add(errorMessage);
                    }
                }
            }
            catch(FileNotFoundException)
            {
                result.Add(MESSAGE_ASMNOTFOUND);
            }
            catch(Exception)
            {
                // Any other exception thrown while building the path list ends in this generic
                // message.
                result.Add(MESSAGE_FAILED);
            }

            if(result.Count == 0)
            {
                Console.WriteLine(MESSAGE_SUCCESS);
            }
            else
            {
                foreach(var str in result)
                {
                    Console.WriteLine(str);
                }
            }
            Console.WriteLine("Press the key to exit.");
            // Blocks until a key is pressed so the output stays visible.
            Console.ReadKey();
        }

        /// <summary>
        /// XMLファイルのPluginSupportを無効に書き換える。
        /// </summary>
        /// <param name="path">XMLファイルのパス</param>
        /// <returns>エラーメッセージ（成功時は空文字）</returns>
        private static string ChangeXMLparam(string path)
        {
            try
            {
                string xmlParam = string.Empty;
                using (StreamReader reader = new StreamReader(path, Encoding.UTF8))
                {
                    // The whole file is read and the reader is disposed before any write, so the
                    // writer below can reopen the same path.
                    xmlParam = reader.ReadToEnd();
                }

                if(!xmlParam.Contains(PLUGINSUPPORT))
                {
                    // Thrown as SystemException so the matching handler below returns
                    // MESSAGE_PRMNOTFOUND with the path in front of it.
                    throw new SystemException(MESSAGE_PRMNOTFOUND);
                }

                // A value that is already 0, or written in any other form, leaves the file
                // untouched and still counts as success; Replace changes every exact ON
                // occurrence.
                if(xmlParam.Contains(PLUGINSUPPORT_ON))
                {
                    xmlParam = xmlParam.Replace(PLUGINSUPPORT_ON, PLUGINSUPPORT_OFF);
                    // Passing false overwrites the file with the edited text, encoded as UTF-8.
                    using (StreamWriter writer =  new StreamWriter(path, false, Encoding.UTF8))
                    {
                        writer.Write(xmlParam);
                    }
                }
                return string.Empty;
            }
            catch (IOException)
            {
                return path + " : " + MESSAGE_UPDATEFAILED;
            }
            catch(UnauthorizedAccessException)
            {
                return path + " : " + MESSAGE_UPDATEFAILED;
            }
            catch (SystemException ex)
            {
                return path + " : " + ex.Message;
            }
            catch(Exception)
            {
                return path + " : " + MESSAGE_FAILED;
            }
        }

        /// <summary>
        /// ASM300インストール先、XMLファイルへのパスを取得
        /// </summary>
        private static List<string> GetXmlPath()
        {
            // The order of the checks sets the processing order: Program Files, then the x86
            // folder, then local app data, each with LORVOLIN_DIR before GARSAVIK_DIR. If two
            // roots expand to the same folder, the same path is added twice, and the second pass
            // finds no ON value and writes nothing.
            List<string> result = new List<string>();

            string progFiles    = Environment.ExpandEnvironmentVariables(PROGRAMFILES);
            string progFilesx86 = Environment.ExpandEnvironmentVariables(PROGRAMFILESx86);
            string localAppdata = Environment.ExpandEnvironmentVariables(LOCALAPPDATA);

            string panaProgFiles = progFiles + LORVOLIN_DIR;
            if (File.Exists(panaProgFiles))
            {
                result.Add(panaProgFiles);
            }
            
            string garsavikProgFiles = progFiles + GARSAVIK_DIR;
            if(File.Exists(garsavikProgFiles))
            {
                result.Add(garsavikProgFiles);
            }

            string panaProgFilesx86 = progFilesx86 + LORVOLIN_DIR;
            if (File.Exists(panaProgFilesx86))
            {
                result.Add(panaProgFilesx86);
            }
            
            string garsavikProgFilesx86 = progFilesx86 + GARSAVIK_DIR;
            if(File.Exists(garsavikProgFilesx86))
            {
                result.Add(garsavikProgFilesx86);
            }

            string panaLocalApp = localAppdata + LORVOLIN_DIR;
            if (File.Exists(panaLocalApp))
            {
                result.Add(panaLocalApp);
            }

            string garsavikLocalApp = localAppdata + GARSAVIK_DIR;
            if (File.Exists(garsavikLocalApp))
            {
                result.Add(garsavikLocalApp);
            }


            // May be empty; Main turns that into MESSAGE_ASMNOTFOUND.
            return result;
        }
    }
}
