/*
 * Runs one update pass for a Windows agent service from the console. Main loads
 * agentconfiguration.xml into a static configuration object and picks the update URL. It confirms
 * the service is installed and stops it. It then uses HTTP_Transferclass to fetch the file list
 * and replace the listed files, and starts the service again. ComputeMD5 supplies the checksum
 * that the download step compares against each entry.
 */
using System;
using System.Diagnostics;
using System.Security.Cryptography;
using System.Xml.Serialization;
using Microsoft.VisualBasic;

namespace Up2date4
{
    public static class Module1
    {

        static agenconfigurationClass AgentConfiguration;
        /// <summary>
        /// Default base URL for filelist.xml and the files; Main replaces it with AgentUpdateURL
        /// when the configuration sets one.
        /// </summary>
        public static string EvteLin_SWB_AGT_Updatepath = "https://www.updates.example/update/swb_agent/2/";
        static HTTP_Transferclass newHttp = new HTTP_Transferclass();
        static FileList Filelist = new FileList();

        /// <summary>
        /// Entry point
        /// </summary>
        [STAThread]
        public static void Main()
        {
            try
            {
                Console.WriteLine("Agent Up2date ver. 4.1");
                Console.WriteLine("Loading Agent Configuration");

                // Must succeed first, because every later step reads AgentConfiguration, which
                // LoadConfiguration fills.
                if (!LoadConfiguration())
                {
                    Console.WriteLine("Error : Could not load Agent Configuration");
                    return;
                }
                // A non-empty configured URL wins; otherwise the default is written into the
                // in-memory configuration so the log line below shows it.
                if (!String.IsNullOrEmpty(AgentConfiguration.AgentUpdateURL))
                {
                    EvteLin_SWB_AGT_Updatepath = AgentConfiguration.AgentUpdateURL;
                }
                else
                {
                    AgentConfiguration.AgentUpdateURL = EvteLin_SWB_AGT_Updatepath;
                }
                Console.WriteLine("Agent Update URL : " + AgentConfiguration.AgentUpdateURL);
                Console.WriteLine("");

                Console.WriteLine("Trying to Stop NSWinAgent !!!");
                // This check ignores case, but StopService matches the name exactly, so the name
                // must match the installed service's case for the stop to succeed.
                if (ServiceFunctions.CheckForServiceByName("NSWinAgent"))
                {
                    Console.WriteLine("Windows Service is Installed");
                }
                else
                {
                    Console.WriteLine("Windows Service is Not Installed");
                    return;
                }
                if (!ServiceFunctions.StopService("NSWinAgent"))
                {
                    Console.WriteLine("Could not Stop Evtelin Security Agent Service");
                    Console.WriteLine("Exiting AgentUp2date4");
                    return;
                }
                else
                {

                    Console.WriteLine("Stopped service Evtelin Security Agent Service");
                    Console.WriteLine("");
                }
                // Each return from here on leaves the service stopped, since the restart is
                // reached only at the end of the try block; an exception caught below skips it
                // too.
                Console.WriteLine("Downloading Updated Filelist !!! " + EvteLin_SWB_AGT_Updatepath);
                Filelist = newHttp.get_fileList(EvteLin_SWB_AGT_Updatepath);
                if (Filelist != null)
                {
                    Console.WriteLine("Received filelist with " + Filelist.Count + " entries");
                }
                else
                {
                    Console.WriteLine("Error loading Filelist!");
                    return;
                }
                // An empty list skips the download but still restarts the service.
                if (Filelist.Count > 0)
                {
                    Console.WriteLine("");
                    Console.WriteLine("Downloading files from Update server.");
                    Console.WriteLine("");
                    if (newHttp.getFiles(EvteLin_SWB_AGT_Updatepath, Environment.CurrentDirectory, Filelist))
                    {
                        Console.WriteLine("Updated " + Filelist.Count.ToString() + " files Successfully !!!!!!");
                    }
                    else
                    {
                        Console.WriteLine("Updating failed with errors !!!!! ");
                    }
                }
                // Reached whether or not the files were updated. StartService returns false when
                // the service is already running, and also on any error.
                if (!ServiceFunctions.StartService("nswinagent"))
                {
                    Console.WriteLine("Failed to start service after update !!");
                }
                else
                {
                    Console.WriteLine("Service started sucessfully");
                }

            }
            catch (Exception ex)
            {
                Console.WriteLine("Error in Main " + ex.Message);
            }
        }
        /// <summary>
        /// Builds the hex string with Conversion.Hex, which gives uppercase digits with no leading
        /// zero: byte 10 adds "A" and byte 171 adds "AB", so the result can be shorter than 32
        /// characters. Returns null if the file cannot be opened or read.
        /// </summary>
        public static string ComputeMD5(string Filename)
        {
            string returnValue;
            try
            {
                using (System.IO.FileStream fs = new System.IO.FileStream(Filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192))
                {
                    MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
                    md5.ComputeHash(fs);
                    returnValue = "";
                    for (int i = 0; i <= md5.Hash.Length - 1; i++)
                    {
                        returnValue += Conversion.Hex(md5.Hash[i]);
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error in ComputeMD5 " + ex.Message);
                returnValue = null;
            }
            return returnValue;
        }

        /// <summary>
        /// True when at least one running process has this name; GetProcessesByName expects the
        /// name without ".exe". Errors give false.
        /// </summary>
        public static bool checkForProcess(string ProcessName)
        {
            bool returnValue;
            try
            {
                if (Process.GetProcessesByName(ProcessName).Length > 0)
                {
                    returnValue = true;
                }
                else
                {
                    returnValue = false;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error in checkForProcess " + ex.Message);
                returnValue = false;
            }
            return returnValue;
        }

        public static bool CheckFolder(string Foldername)
        {
            try
            {
                return System.IO.Directory.Exists(Environment.CurrentDirectory + "\\" + Foldername);
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// CreateDirectory also succeeds for an existing folder, so true means the folder exists
        /// afterwards, not that it is new.
        /// </summary>
        public static bool CreateFolder(string FolderNAme)
        {
            try
            {
                return System.IO.Directory.CreateDirectory(Environment.CurrentDirectory + "\\" + FolderNAme).Exists;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns false when agentconfiguration.xml is missing or cannot be deserialized;
        /// AgentConfiguration then keeps its earlier value.
        /// </summary>
        public static bool LoadConfiguration()
        {
            try
            {
                if (System.IO.File.Exists(Environment.CurrentDirectory + "/agentconfiguration.xml"))
                {
                    XmlSerializer xmlread = new XmlSerializer(typeof(agenconfigurationClass));
                    using (var fs = new System.IO.FileStream(Environment.CurrentDirectory + "/agentconfiguration.xml", System.IO.FileMode.Open))
                    {
                        AgentConfiguration = (agenconfigurationClass)xmlread.Deserialize(fs);
                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                return false;
            }
        }

    }

    /// <summary>
    /// Shape of agentconfiguration.xml, matched by the serializer to elements named after the
    /// public fields; Main reads only AgentUpdateURL.
    /// </summary>
    public class agenconfigurationClass
    {
        public string DeviceID;
        public string ManagementServer;
        public string AgentIP;
        public int ConnectionTimeout;
        public int ReconnectTime;
        public bool CollectEventlog;
        public bool CollectServices;
        public bool CollectMonitors;
        public string AgentUpdateURL;
    }

}
