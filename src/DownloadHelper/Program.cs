/*
 * Downloads a project's input files for one job, retries the whole download up to three times, and
 * reports progress through a JSON status file. Main reads the paths, project name, status file,
 * type and ID from the command line. It resets the project folders and calls DownloadData, which
 * writes "downloading" and then either "done" or a "downloadfail" code into the status file. For
 * any type except datafactory, four fixed files come from the scenes host; for datafactory, an OSS
 * bucket listing under a prefix decides which files come from the files host. DownloadFile and
 * DownloadFileUTF8 do the HTTP transfers and turn every exception into false.
 */
using Aliyun.OSS;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace DownloadHelper
{
    class Program
    {
        public const string accessKeyId = "<ACCESS_KEY_ID>";
        public const string accessKeySecret = "<ACCESS_KEY_SECRET>";
        // The OSS endpoint and the two download hosts can be pointed elsewhere by these settings.
        public static string endpoint => Environment.GetEnvironmentVariable("OSS_ENDPOINT") ?? "oss-cn-shenzhen.aliyuncs.com";
        public static string scenesHost => Environment.GetEnvironmentVariable("SCENES_HOST") ?? "https://scenes.example";
        public static string filesHost => Environment.GetEnvironmentVariable("FILES_HOST") ?? "https://files.example";
        /// <summary>
        /// Created on the first datafactory download and kept for later attempts in the same run.
        /// </summary>
        static OssClient client = null;
        /// <summary>
        /// Set once by Main. Paths are joined by plain concatenation, so this must end with a
        /// separator, e.g. "in/" plus "P1" gives "in/P1".
        /// </summary>
        static string inputPath = "";
        /// <summary>
        /// Only Main uses this; it empties and recreates the project folder under it on every
        /// attempt.
        /// </summary>
        static string outputPath = "";

        static void Main(string[] args)
        {
            // Fewer than six arguments end the program silently, without touching the status file.
            if (args.Length < 6)
            {
                return;
            }
            // gb2312, read by DownloadFileUTF8, is one of the code-page encodings.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            inputPath = args[0];
            outputPath = args[1];
            string ProjectName = args[2];
            // The JSON file that DownloadData rewrites at every state change.
            string statusPath = args[3];
            // The value datafactory selects the OSS listing path; any other value selects the four
            // fixed scene files.
            string type = args[4];
            string ID = args[5];
            string postfix = "datasmitch";
            // An optional seventh argument replaces the default postfix, which is a segment of the
            // OSS prefix and of every files-host URL.
            if (args.Length > 6)
            {
                postfix = args[6];
            }
            bool suc = false;
            int count = 0;
            // Up to three attempts; each one starts from empty project folders, so files from a
            // failed attempt do not carry over.
            do
            {
                Thread.Sleep(500);
                if (!Directory.Exists(inputPath))
                {
                    Directory.CreateDirectory(inputPath);
                }
                if (!Directory.Exists(outputPath))
                {
                    Directory.CreateDirectory(outputPath);
                }
                if (Directory.Exists(inputPath + ProjectName))
                {
                    Directory.Delete(inputPath + ProjectName, true);
                }
                if (Directory.Exists(outputPath + ProjectName))
                {
                    Directory.Delete(outputPath + ProjectName, true);
                }
                // The start message shows the zero-based attempt and the end message shows the
                // one-based count, e.g. 0 and then 1 on the first attempt.
                Console.WriteLine("开始第{0}次下载", count);
                Directory.CreateDirectory(inputPath + ProjectName);
                Directory.CreateDirectory(outputPath + ProjectName);
                suc = DownloadData(ProjectName, statusPath, type, ID, postfix);
                count++;
                Console.WriteLine("完成第{0}次下载", count);
            }
            while (suc == false && count < 3);
            // Prints True or False as the result of the run.
            Console.WriteLine(suc);
        }

        static bool DownloadFile(string URL, string filename)
        {
            try
            {
                HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(URL);
                // The 10-second timeout covers waiting for the response, not copying the body.
                request.Timeout = 10000;
                using HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                using Stream responseStream = response.GetResponseStream();
                using Stream fileStream = new FileStream(filename, FileMode.Create);
                // Copies the body in 2048-byte chunks until Read returns 0; FileMode.Create
                // overwrites any earlier file of the same name.
                byte[] buffer = new byte[2048];
                int readSize = responseStream.Read(buffer, 0, buffer.Length);
                while (readSize > 0)
                {
                    fileStream.Write(buffer, 0, readSize);
                    readSize = responseStream.Read(buffer, 0, buffer.Length);
                }
                fileStream.Close();
                responseStream.Close();
                response.Close();
                request.Abort();
                return true;
            }
            catch (Exception ex)
            {
                // Any failure, such as a name lookup, an HTTP error status or a disk write, is
                // printed and reported as false.
                Console.WriteLine(ex.ToString());
                return false;
            } // end of catch 

        }

        /// <summary>
        /// Reads the body as text and rewrites it to the file. Any exception is printed and turned
        /// into false so the caller can record a failure code.
        /// </summary>
        static bool DownloadFileUTF8(string URL, string filename)
        {
            try
            {
                HttpWebRequest req = (HttpWebRequest)HttpWebRequest.Create(URL);
                HttpWebResponse res = (HttpWebResponse)req.GetResponse();
                Encoding codeType;
                if (string.IsNullOrEmpty(res.CharacterSet))
                    codeType = Encoding.Default;//这种清情况下会适用操作系统的默认编码
                else
                    codeType = Encoding.GetEncoding(res.CharacterSet);
                // The body is decoded as gb2312 and File.WriteAllText writes it back as UTF-8;
                // this needs the provider that Main registers.
                using (var sr = new StreamReader(res.GetResponseStream(), Encoding.GetEncoding("gb2312")))//使用StreamReader类来读取内容
                {
                    var html = sr.ReadToEnd();//读取到的内容
                    File.WriteAllText(filename, html);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            } // end of catch 
            return true;

        }

        static bool DownloadData(string ProjectName, string statusPath, string type, string ID, string postfix = "datasmitch")
        {
            // The status file must already exist and hold JSON for Status; a missing or unreadable
            // file throws out of Main, since nothing catches it.
            string jsonStr = File.ReadAllText(statusPath);
            Status status = JsonConvert.DeserializeObject<Status>(jsonStr);
            // Written before any transfer starts, so the file shows progress while downloads run.
            status.state = "downloading";
            string newStatus = JsonConvert.SerializeObject(status);
            Console.WriteLine("have status");
            File.WriteAllText(statusPath, newStatus);

            // Each failing step below writes its own "downloadfail" code, so the status file shows
            // which step stopped; returning false lets Main retry.
            if (type != "datafactory")
            {
                int actionID = 0;
                // A non-integer ID fails at once with code -0.
                if (!Int32.TryParse(ID, out actionID))
                {
                    status.state = "downloadfail -0";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }
                // ID 0 selects changeData and any other number selects a proLightData subfolder,
                // e.g. ID 7 with project P1 gives /data/dataP1/proLightData/7/decoration.json.
                string dataFolder = actionID == 0 ? "changeData" : "proLightData/" + actionID;
                // The four files are fetched in this order, and the first failure stops the rest
                // with a code from -1 to -4.
                if (!DownloadFile(scenesHost + "/data/data" + ProjectName + "/" + dataFolder + "/decoration.json", inputPath + ProjectName + "/decoration.json"))
                {
                    status.state = "downloadfail -1";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }
                if (!DownloadFile(scenesHost + "/data/data" + ProjectName + "/" + dataFolder + "/objectPosition.json", inputPath + ProjectName + "/objectPosition.json"))
                {
                    status.state = "downloadfail -2";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }
                if (!DownloadFile(scenesHost + "/data/data" + ProjectName + "/" + dataFolder + "/vision.txt", inputPath + ProjectName + "/vision.txt"))
                {
                    status.state = "downloadfail -3";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }
                // FileStream does not create folders, so Obj must exist before floorplan.obj is
                // written.
                Directory.CreateDirectory(inputPath + ProjectName + "/Obj/");
                if (!DownloadFile(scenesHost + "/data/data" + ProjectName + "/" + dataFolder + "/Obj/floorplan.obj", inputPath + ProjectName + "/Obj/floorplan.obj"))
                {
                    status.state = "downloadfail -4";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }

                status.state = "done";
                newStatus = JsonConvert.SerializeObject(status);
                File.WriteAllText(statusPath, newStatus);
                return true;
            }
            else
            {
                int ActionID = 0;
                // The ID must still parse as an integer here, though the listing prefix below is
                // built only from postfix and ProjectName.
                if (!Int32.TryParse(ID, out ActionID))
                {
                    status.state = "downloadfail -0";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }
                // Kept across attempts in the same run because the field is static.
                if (client == null)
                {
                    client = new OssClient(endpoint, accessKeyId, accessKeySecret);
                }
                var listObjectsRequest = new Aliyun.OSS.ListObjectsRequest("4d-tjw");
                Console.WriteLine("domain/eHome/furniture/InitialData/" + postfix + "/" + ProjectName + "/");
                listObjectsRequest.Prefix = "domain/eHome/furniture/InitialData/" + postfix + "/" + ProjectName + "/";
                listObjectsRequest.Marker = "";
                // The listing comes in pages of at most 100 keys; all pages are gathered, and both
                // passes below read this same list.
                listObjectsRequest.MaxKeys = 100;
                Aliyun.OSS.ObjectListing list = client.ListObjects(listObjectsRequest);
                var objects = new List<OssObjectSummary>(list.ObjectSummaries);
                while (list.IsTruncated)
                {
                    listObjectsRequest.Marker = list.NextMarker;
                    list = client.ListObjects(listObjectsRequest);
                    objects.AddRange(list.ObjectSummaries);
                }
                string udatasmithName = "";
                int count = 0;
                // First pass: every .udatasmith or .fbx key is downloaded into the project folder
                // under its last path segment, and udatasmithName keeps the last such name in
                // listing order.
                foreach (OssObjectSummary data in objects)
                {
                    if (data.Key.Contains(".udatasmith") || data.Key.Contains(".fbx"))
                    {
                        count++;
                        string[] keyParts = data.Key.Split('/');
                        udatasmithName = keyParts[keyParts.Length - 1];
                        // The ticks value in the v query makes each request URL unique.
                        string dataUrl = string.Format(filesHost + "/domain/eHome/furniture/InitialData/{0}/{1}/{2}?v={3}", postfix, ProjectName, udatasmithName, DateTime.Now.Ticks);
                        Console.WriteLine(dataUrl);
                        // A failed file stops the pass with code -1, the same code the other
                        // branch uses for decoration.json.
                        if (!DownloadFile(dataUrl, inputPath + ProjectName + "/" + udatasmithName))
                        {
                            Console.WriteLine("111");
                            status.state = "downloadfail -1";
                            newStatus = JsonConvert.SerializeObject(status);
                            File.WriteAllText(statusPath, newStatus);
                            return false;
                        }
                    }
                }
                // count counts the .udatasmith and .fbx keys, so this fails when none was found.
                if (count < 1)
                {
                    Console.WriteLine("1.51.51.51.51.51.51.51.51.51.51.51.5");
                    status.state = "downloadfail -1.5";
                    newStatus = JsonConvert.SerializeObject(status);
                    File.WriteAllText(statusPath, newStatus);
                    return false;
                }
                // Strips any backslash path and the extension, e.g. scene.udatasmith becomes
                // scene.
                udatasmithName = udatasmithName.Substring(udatasmithName.LastIndexOf("\\") + 1, udatasmithName.LastIndexOf(".") - udatasmithName.LastIndexOf("\\") - 1);

                // Every later asset goes into a folder named after the stripped name, e.g.
                // scene_Assets.
                Directory.CreateDirectory(inputPath + ProjectName + "/" + udatasmithName + "_Assets/");
                // Second pass over the same listing: the else-if order decides each key's
                // category, and matching looks for the extension anywhere in the key. The .udsmesh
                // test is case-sensitive, while the image, .obj and .txt tests lowercase the key
                // first.
                foreach (OssObjectSummary data in objects)
                {
                    if (data.Key.Contains(".udsmesh"))
                    {
                        string[] keyParts = data.Key.Split('/');
                        string meshName = keyParts[keyParts.Length - 1];
                        if (!DownloadFile(string.Format(filesHost + "/domain/eHome/furniture/InitialData/{0}/{1}/{2}?v={3}", postfix, ProjectName, meshName, DateTime.Now.Ticks), inputPath + ProjectName + "/" + udatasmithName + "_Assets/" + meshName))
                        {
                            Console.WriteLine("222");
                            status.state = "downloadfail -2";
                            newStatus = JsonConvert.SerializeObject(status);
                            File.WriteAllText(statusPath, newStatus);
                            return false;
                        }
                    }
                    else if (data.Key.ToLower().Contains(".jpg") || data.Key.ToLower().Contains(".png") || data.Key.ToLower().Contains(".tga") || data.Key.ToLower().Contains(".jpeg"))
                    {
                        string[] keyParts = data.Key.Split('/');
                        string textureName = keyParts[keyParts.Length - 1];
                        if (!DownloadFile(string.Format(filesHost + "/domain/eHome/furniture/InitialData/{0}/{1}/{2}?v={3}", postfix, ProjectName, textureName, DateTime.Now.Ticks), inputPath + ProjectName + "/" + udatasmithName + "_Assets/" + textureName))
                        {
                            Console.WriteLine("222");
                            status.state = "downloadfail -3";
                            newStatus = JsonConvert.SerializeObject(status);
                            File.WriteAllText(statusPath, newStatus);
                            return false;
                        }
                    }
                    else if (data.Key.ToLower().Contains(".obj"))
                    {
                        string[] keyParts = data.Key.Split('/');
                        string meshName = keyParts[keyParts.Length - 1];
                        // Every .obj key is saved as mesh.obj, so with several such keys the last
                        // one downloaded is kept.
                        if (!DownloadFile(string.Format(filesHost + "/domain/eHome/furniture/InitialData/{0}/{1}/{2}?v={3}", postfix, ProjectName, meshName, DateTime.Now.Ticks), inputPath + ProjectName + "/" + udatasmithName + "_Assets/mesh.obj"))
                        {
                            Console.WriteLine("333");
                            status.state = "downloadfail -4";
                            newStatus = JsonConvert.SerializeObject(status);
                            File.WriteAllText(statusPath, newStatus);
                            return false;
                        }
                    }
                    else if (data.Key.ToLower().Contains(".txt"))
                    {
                        string[] keyParts = data.Key.Split('/');
                        string matMapName = keyParts[keyParts.Length - 1];
                        // Every .txt key is saved as MeshMatMap.txt.
                        string filePath = inputPath + ProjectName + "/" + udatasmithName + "_Assets/MeshMatMap.txt";
                        // Unlike the other assets, this text goes through DownloadFileUTF8 and is
                        // re-encoded as UTF-8 on the way.
                        if (!DownloadFileUTF8(string.Format(filesHost + "/domain/eHome/furniture/InitialData/{0}/{1}/{2}?v={3}", postfix, ProjectName, matMapName, DateTime.Now.Ticks), filePath))
                        {
                            Console.WriteLine("444");
                            status.state = "downloadfail -5";
                            newStatus = JsonConvert.SerializeObject(status);
                            File.WriteAllText(statusPath, newStatus);
                            return false;
                        }
                    }
                }
                // Reached only when both passes finish; keys that match no category are skipped.
                status.state = "done";
                newStatus = JsonConvert.SerializeObject(status);
                File.WriteAllText(statusPath, newStatus);
                return true;
            }
        }
    }
}
