/*
 * Tests DownloadHelper end to end: ServedFolder writes scene folders and bucket files under a
 * temporary root, starts StandInServer.Server on a free loopback port, and sets the three host
 * variables to that port. ProgramTests shares one ServedFolder across its tests through the class
 * fixture, so each test rewrites the status file before it runs. Run then calls DownloadHelper's
 * entry point in this process, which sees the same environment variables. Each test checks the
 * printed result, the status file and the downloaded files.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using Xunit;

namespace DownloadHelper.Tests
{
    /// <summary>
    /// Serves a folder of scenes and a bucket from the stand-in server, and points DownloadHelper's
    /// settings at it.
    /// </summary>
    public class ServedFolder : IDisposable
    {
        /// <summary>
        /// Files are written under served/ plus this path, so the server reads 4d-tjw as the
        /// bucket's folder, and FILES_HOST's /4d-tjw path resolves to the same files.
        /// </summary>
        public const string Bucket = "4d-tjw/domain/eHome/furniture/InitialData/";
        /// <summary>
        /// A fresh GUID keeps separate runs from sharing or deleting each other's files.
        /// </summary>
        public readonly string Root = Path.Combine(Path.GetTempPath(), "downloadhelper-" + Guid.NewGuid().ToString("N"));
        private readonly HttpListener server;

        public ServedFolder()
        {
            foreach (string folder in new[] { "changeData", "proLightData/7" })
            {
                foreach (string file in new[] { "decoration.json", "objectPosition.json", "vision.txt", "Obj/floorplan.obj" })
                {
                    // Each file's content is its folder and name, so a downloaded file's text
                    // shows which scene folder it came from.
                    Write("data/dataScene/" + folder + "/" + file, Encoding.UTF8.GetBytes(folder + " " + file));
                }
            }
            // Only two of the four scene files, so this scene is incomplete.
            Write("data/dataNoVision/changeData/decoration.json", new byte[1]);
            Write("data/dataNoVision/changeData/objectPosition.json", new byte[1]);
            foreach (string project in new[] { "datasmitch/Chair/", "other/Table/" })
            {
                foreach (string file in new[] { "Arm.fbx", "Chair.udatasmith", "part.udsmesh", "wood.JPG", "leg.png", "bump.tga", "photo.jpeg", "model.obj" })
                {
                    Write(Bucket + project + file, Encoding.UTF8.GetBytes(file));
                }
                // "材质" in gb2312.
                Write(Bucket + project + "map.txt", new byte[] { 0xB2, 0xC4, 0xD6, 0xCA });
            }
            // A second listing page: these sort between Chair.udatasmith and the other assets.
            for (int i = 0; i < 100; i++)
            {
                // Ordinal sorting puts the uppercase Arm.fbx and Chair.udatasmith before these, so
                // in a page of 100 keys the page ends at a097, and a098, a099 and the remaining
                // assets (bump.tga onward) come on the next page.
                Write(Bucket + "datasmitch/Chair/a" + i.ToString("D3") + ".png", new byte[1]);
            }
            Write(Bucket + "datasmitch/NoModel/part.udsmesh", new byte[1]);
            Write(Bucket + "datasmitch/BadMap/BadMap.udatasmith", new byte[1]);
            // Listed under a subfolder, so the files host has no map at the project's own path.
            Write(Bucket + "datasmitch/BadMap/maps/map.txt", new byte[1]);

            // Binding to port 0 lets the OS pick a free port, which is read and released for the
            // server to take.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            server = StandInServer.Server.Start(Path.Combine(Root, "served"), port);
            Environment.SetEnvironmentVariable("OSS_ENDPOINT", "http://127.0.0.1:" + port);
            Environment.SetEnvironmentVariable("SCENES_HOST", "http://127.0.0.1:" + port);
            Environment.SetEnvironmentVariable("FILES_HOST", "http://127.0.0.1:" + port + "/4d-tjw");
        }

        private void Write(string path, byte[] content)
        {
            string file = Path.Combine(Root, "served", path);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllBytes(file, content);
        }

        public void Dispose()
        {
            // Closing the listener makes GetContext throw HttpListenerException, which ends the
            // server's accept loop.
            server.Close();
            Directory.Delete(Root, true);
        }
    }

    public class ProgramTests : IClassFixture<ServedFolder>
    {
        private readonly string input;
        private readonly string status;

        public ProgramTests(ServedFolder served)
        {
            // The same input folder serves every test, so files from earlier tests can still be
            // there.
            input = Path.Combine(served.Root, "in") + "/";
            status = Path.Combine(served.Root, "status.json");
        }

        /// <summary>Runs DownloadHelper's entry point and returns what it printed.</summary>
        private string Run(params string[] args)
        {
            TextWriter console = Console.Out;
            var printed = new StringWriter();
            Console.SetOut(printed);
            try
            {
                // The entry point takes the argument array as its single parameter, hence the
                // one-element object array.
                Assembly.Load("DownloadHelper").EntryPoint.Invoke(null, new object[] { args });
            }
            finally
            {
                // Restored in finally so that an exception from the entry point does not leave
                // later tests printing into this writer.
                Console.SetOut(console);
            }
            return printed.ToString();
        }

        /// <summary>
        /// Arguments are input folder, output folder, project, status file, type, id and an
        /// optional folder; the status starts as "new" so each test can see its own update.
        /// </summary>
        private string[] Start(string project, string type, string id, string folder = null)
        {
            File.WriteAllText(status, "{\"name\":\"" + project + "\",\"state\":\"new\"}");
            string output = Path.Combine(Path.GetDirectoryName(status), "out") + "/";
            return folder == null
                ? new[] { input, output, project, status, type, id }
                : new[] { input, output, project, status, type, id, folder };
        }

        [Theory]
        [InlineData("0", "changeData")]
        [InlineData("7", "proLightData/7")]
        public void WebSceneDownloadFetchesTheFourFilesOfTheChosenFolder(string id, string folder)
        {
            Directory.CreateDirectory(input + "Scene");
            // Checks that the project folder is emptied before the download.
            File.WriteAllText(input + "Scene/stale.txt", "");

            string printed = Run(Start("Scene", "scene", id));

            Assert.EndsWith("True" + Environment.NewLine, printed);
            Assert.Equal("{\"name\":\"Scene\",\"state\":\"done\"}", File.ReadAllText(status));
            Assert.False(File.Exists(input + "Scene/stale.txt"));
            foreach (string file in new[] { "decoration.json", "objectPosition.json", "vision.txt", "Obj/floorplan.obj" })
            {
                Assert.Equal(folder + " " + file, File.ReadAllText(input + "Scene/" + file));
            }
        }

        [Theory]
        [InlineData("Chair", null)]
        [InlineData("Table", "other")]
        public void DatafactoryDownloadPutsEachKindOfFileInItsPlace(string project, string folder)
        {
            // With no folder given, Chair is read from datasmitch; Table comes from "other".
            string printed = Run(Start(project, "datafactory", "0", folder));

            Assert.EndsWith("True" + Environment.NewLine, printed);
            Assert.Equal("{\"name\":\"" + project + "\",\"state\":\"done\"}", File.ReadAllText(status));
            string folderOf = input + project + "/";
            Assert.Equal("Arm.fbx", File.ReadAllText(folderOf + "Arm.fbx"));
            Assert.Equal("Chair.udatasmith", File.ReadAllText(folderOf + "Chair.udatasmith"));
            foreach (string file in new[] { "part.udsmesh", "wood.JPG", "leg.png", "bump.tga", "photo.jpeg" })
            {
                Assert.Equal(file, File.ReadAllText(folderOf + "Chair_Assets/" + file));
            }
            // model.obj is saved as mesh.obj, and map.txt's gb2312 bytes are saved as UTF-8 in
            // MeshMatMap.txt.
            Assert.Equal("model.obj", File.ReadAllText(folderOf + "Chair_Assets/mesh.obj"));
            Assert.Equal(Encoding.UTF8.GetBytes("材质"), File.ReadAllBytes(folderOf + "Chair_Assets/MeshMatMap.txt"));
        }

        [Theory]
        [InlineData("scene", "Scene", "x", "downloadfail -0")]
        [InlineData("scene", "NoVision", "0", "downloadfail -3")]
        [InlineData("datafactory", "Empty", "0", "downloadfail -1.5")]
        [InlineData("datafactory", "NoModel", "0", "downloadfail -1.5")]
        [InlineData("datafactory", "BadMap", "0", "downloadfail -5")]
        public void FailureIsRecordedWithItsCodeAfterThreeAttempts(string type, string project, string id, string state)
        {
            string printed = Run(Start(project, type, id));

            Assert.Contains("完成第3次下载", printed);
            Assert.EndsWith("False" + Environment.NewLine, printed);
            Assert.Equal("{\"name\":\"" + project + "\",\"state\":\"" + state + "\"}", File.ReadAllText(status));
        }

        [Fact]
        public void FewerThanSixArgumentsLeaveTheStatusFileAsItWas()
        {
            string[] args = Start("Scene", "scene", "0");

            // Dropping the id leaves five arguments; the run must print nothing and leave the
            // status file unchanged.
            string printed = Run(args[..5]);

            Assert.Equal("", printed);
            Assert.Equal("{\"name\":\"Scene\",\"state\":\"new\"}", File.ReadAllText(status));
        }
    }
}
