/*
 * Fetches an update manifest and the files it lists over HTTP. get_fileList downloads filelist.xml
 * from a base URL and passes the stream to LoadFileFromStream, which deserializes it into a
 * FileList of FileListClass entries. getFiles walks that list and downloads each entry beside its
 * resolved local target. It checks the MD5 against the entry and only then copies the download
 * over the target. Failures come back as null or false instead of exceptions.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Xml.Serialization;

namespace Up2date4
{
    public class HTTP_Transferclass
    {
        public HTTP_Transferclass()
        {
        }



        /// <summary>
        /// The file name is appended directly, so httpPath must end with a separator: a base of
        /// ".../2/" requests ".../2/filelist.xml". The request times out after 3 seconds, and any
        /// failure, including a bad XML body, yields null.
        /// </summary>
        public FileList get_fileList(string httpPath)
        {
            FileList returnValue;
            try
            {
                WebRequest webReq;
                WebResponse webRes;
                webReq = HttpWebRequest.Create(httpPath + "filelist.xml");
                webReq.Timeout = 3000;
                webRes = webReq.GetResponse();
                using (StreamReader readStream = new StreamReader(webRes.GetResponseStream()))
                {
                    returnValue = LoadFileFromStream(readStream);
                    readStream.Close();
                    webRes.Close();
                }

            }
            catch (Exception ex)
            {
                returnValue = null;
            }
            return returnValue;
        }

        /// <summary>
        /// Entries are handled in list order, and the loop stops at the first bad path or checksum,
        /// so files replaced before that point stay replaced. The result is true only when the list
        /// has entries and each one was written; an empty list returns false, and a null list
        /// throws inside the try and also returns false.
        /// </summary>
        public bool getFiles(string httpPath, string NewPath, FileList filelist)
        {
            bool returnValue = false;
            try
            {
                if (filelist.Count > 0)
                {
                    foreach (FileListClass item in filelist)
                    {
                        string updatefile = httpPath + item.FileName;
                        string targetPath = GetTargetPath(item.RealFilename);
                        if (targetPath == null)
                        {
                            Console.WriteLine("Error in Getfiles, file name outside update folder : " + item.RealFilename);
                            returnValue = false;
                            return returnValue;
                        }
                        
                        Console.Write("Retrieving From : " + updatefile);
                        WebRequest webRequest = WebRequest.Create(updatefile);
                        webRequest.Timeout = 10000;
                        // The download goes to a file beside the target, which replaces it only once its checksum is right.
                        string downloadPath = targetPath + ".download";
                        using (WebResponse webResponse = webRequest.GetResponse())
                        using (FileStream writer = new FileStream(downloadPath, FileMode.Create))
                        {
                            Console.WriteLine("Retrieving : " + item.RealFilename);
                            Stream resstream = webResponse.GetResponseStream();
                            BinaryReader reader = new BinaryReader(resstream);
                            BinaryWriter bwriter = new BinaryWriter(writer);

                            bool bytegood = true;
                            // Copies one byte at a time until ReadByte throws at the end of the
                            // stream, which is what ends the loop; any other read error ends it
                            // the same way and leaves a shorter file for the MD5 check below.
                            while (bytegood)
                            {
                                try
                                {
                                    byte b = reader.ReadByte();
                                    bwriter.Write(b);
                                }
                                catch (Exception ex)
                                {
                                    bytegood = false;
                                }
                            }

                            reader.Close();
                            bwriter.Close();
                            writer.Close();
                        }
                        Console.WriteLine(item.FileName + " : " + item.RealFilename + " Retrieved");

                        Console.WriteLine("Retrieving : Checking MD5 checksum");
                        // ComputeMD5 returns null when it cannot read the file, and calling Equals
                        // on that throws, so the outer catch returns false and leaves the
                        // .download file in place. The comparison is ordinal and case-sensitive,
                        // so FileMD5 must use the uppercase, unpadded hex that ComputeMD5 builds.
                        if (!Module1.ComputeMD5(downloadPath).Equals(item.FileMD5))
                        {
                            Console.WriteLine("Error in file checksum, MD5 is not true");
                            File.Delete(downloadPath);
                            returnValue = false;
                            return returnValue;
                        }
                        else
                        {
                            // Overwrite is allowed so an existing target is replaced; the
                            // temporary copy is deleted only after the copy succeeds.
                            File.Copy(downloadPath, targetPath, true);
                            File.Delete(downloadPath);
                            Console.WriteLine(" checksum for file is OK !!!");
                        }
                    }
                    returnValue = true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error in Getfiles " + ex.Message);
                returnValue = false;
            }
            return returnValue;
        }


        /// <summary>
        /// Resolves fileName under the current directory and returns null when the result falls
        /// outside it. The trailing separator keeps a sibling such as "C:\app2" from passing as a
        /// prefix of "C:\app". For example "lib\a.dll" gives "C:\app\lib\a.dll", while "..\a.dll"
        /// gives "C:\a.dll" and returns null.
        /// </summary>
        private static string GetTargetPath(string fileName)
        {
            string baseDir = Path.GetFullPath(Environment.CurrentDirectory);
            if (!baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                baseDir += Path.DirectorySeparatorChar;
            }
            string fullPath = Path.GetFullPath(Environment.CurrentDirectory + "\\" + fileName);
            if (!fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            return fullPath;
        }

        /// <summary>
        /// Any parse or type error returns null instead of throwing; the reader is closed on
        /// success.
        /// </summary>
        public FileList LoadFileFromStream(StreamReader data)
        {
            FileList returnValue = null;
            try
            {
                XmlSerializer xmlread = new XmlSerializer(typeof(FileList));

                returnValue = (FileList)xmlread.Deserialize(data);
                data.Close();
                data = null;

            }
            catch (Exception ex)
            {
                returnValue = null;
            }
            return returnValue;
        }

    }


    [Serializable]
    public class FileListClass
    {
        public string FileName;
        public string RealFilename;
        public string FileMD5;
        public string FileUrl;
    }

    /// <summary>
    /// Because it implements ICollection, the XML serializer handles it as a collection of
    /// FileListClass items through Add and the int indexer. Add returns the new count, so the first
    /// Add returns 1.
    /// </summary>
    [Serializable]
    public class FileList : ICollection
    {
        public string CreationDate;
        public System.Collections.ArrayList m_fileList;

        public FileList()
        {
            m_fileList = new System.Collections.ArrayList();
        }

        public FileListClass this[int index]
        {
            get { return (FileListClass)m_fileList[index]; }
        }

        public int Add(FileListClass newFile)
        {
            m_fileList.Add(newFile);
            return (m_fileList.Count);
        }


        public void CopyTo(Array array, int index)
        {
            m_fileList.CopyTo(array, index);
        }

        public int Count
        {
            get { return (m_fileList.Count); }
        }

        public bool IsSynchronized
        {
            get { return (false); }
        }

        public object SyncRoot
        {
            get { return this; }
        }

        public System.Collections.IEnumerator GetEnumerator()
        {
            return m_fileList.GetEnumerator();
        }

    }

}
