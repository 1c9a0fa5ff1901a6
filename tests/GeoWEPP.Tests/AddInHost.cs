using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Framework;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GeoWEPP.Tests
{
    /// <summary>
    /// A project folder with a document, joined to the add-in as ArcMap joins them: the document
    /// opened, the add-in's startup object handed the application as its hook.
    /// </summary>
    public class AddInHost : IDisposable
    {
        public static readonly string RepoRoot = FindRoot();
        public readonly string Folder;
        public readonly MxDocumentClass Document = new MxDocumentClass();
        readonly Internal.AddInStartupObject startup = new Internal.AddInStartupObject();

        static string FindRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "GeoWEPP.sln"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }

        /// <summary>A folder holding the document (layers: name, file in the folder) and the grids.</summary>
        public AddInHost(params string[] layers)
        {
            Folder = Path.Combine(Path.GetTempPath(), "gwaddin" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(Path.Combine(Folder, "RasterDataset"));
            var lines = new List<string>();
            for (int i = 0; i < layers.Length; i += 2)
                lines.Add("layer\t" + layers[i] + "\t" + Path.Combine(Folder, layers[i + 1]));
            File.WriteAllLines(DocumentPath, lines);
            Document.Read(DocumentPath);
            var app = (ESRI.ArcGIS.Framework.Application)Document.Parent;
            AppRef.Running = app;
            app.Visible = true;
            // Each ArcMap run is a new process: forget the application the add-in cached.
            typeof(ThisAddIn).Assembly.GetType("GeoWEPP.ArcMap").GetField("s_app", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
            startup.Connect(app);
        }

        public string DocumentPath { get { return Path.Combine(Folder, "Test_GeoWEPP_Project.mxd"); } }

        public string FilePath(string name) { return Path.Combine(Folder, name); }

        /// <summary>Writes an integer grid of the given rows (values separated by spaces).</summary>
        public void WriteGrid(string name, params string[] rows)
        {
            File.WriteAllLines(FilePath(name), new[] { "ncols " + rows[0].Split(' ').Length, "nrows " + rows.Length, "xllcorner 0",
                "yllcorner 0", "cellsize 1", "NODATA_value -9999" }.Concat(rows));
        }

        public void Dispose()
        {
            startup.Disconnect();
            AppRef.Running = null;
        }

        /// <summary>Runs ArcMap (the stand-in host) on the document as its own process; returns what it printed.</summary>
        public string RunArcMap(string command, string args = "")
        {
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(RepoRoot, "build", "ArcMap", "ArcMap.exe") + "\" \"" + DocumentPath + "\" " + command + " " + args)
            { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Folder };
            using (Process p = Process.Start(start))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                Assert.Equal(0, p.ExitCode);
                return output;
            }
        }
    }
}
