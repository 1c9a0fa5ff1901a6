using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace GeoWEPP.Tests
{
    /// <summary>
    /// A project the launcher made from the example Valley, copied for each test, on which the
    /// ArcMap stand-in runs the add-in's commands as their own processes; the test answers the
    /// windows they open (its own and the task manager's) with xdotool under Xvfb.
    /// </summary>
    public class ArcMapSession
    {
        public static readonly string GeoWEPP = MakeGeoWEPPFolder();
        static readonly Dictionary<string, string> stages = new Dictionary<string, string>();
        public readonly string Folder;
        public readonly List<string> Titles = new List<string>();

        /// <summary>The example's outlet, a hill (22), a channel cell (14) and a point outside the watershed.</summary>
        public const string Outlet = "500465 4400105", Hill = "500105 4400705", Channel = "500465 4400525", Outside = "500105 4400075";

        static string MakeGeoWEPPFolder()
        {
            string source = Path.Combine(AddInHost.RepoRoot, "build", "GeoWEPP");
            string folder = Path.Combine(Path.GetTempPath(), "geowepp" + Guid.NewGuid().ToString("N").Substring(0, 8));
            foreach (string dir in Directory.GetDirectories(source, "*", SearchOption.AllDirectories).Where(d => !d.Contains("/Projects/")))
                Directory.CreateDirectory(dir.Replace(source, folder));
            foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories).Where(d => !d.Contains("/Projects/")))
                File.Copy(file, file.Replace(source, folder));
            var launcher = new ArcMapSession(folder);
            launcher.Drive(Path.Combine(folder, "GEOWEPPInterface1.exe"), "", "click Start Demo");
            return folder;
        }

        ArcMapSession(string folder) { Folder = folder; }

        /// <summary>A copy of the demo project at a stage: "demo", "network" (CSA 5 ha, MSCL
        /// 100 m), "outlet" (subcatchments of the example's outlet) or "run" (watershed accepted).</summary>
        public ArcMapSession(string stage, string name)
        {
            string source;
            lock (stages)
                if (!stages.TryGetValue(stage, out source))
                {
                    var previous = stage == "demo" ? null : new ArcMapSession(stage == "network" ? "demo" : stage == "outlet" ? "network" : "outlet", stage);
                    if (stage == "demo") source = Path.Combine(GeoWEPP, "Projects", "Valley");
                    else
                    {
                        if (stage == "network") previous.Run("CSABtn", "", "click OK");
                        if (stage == "outlet") previous.Run("OutletPointTool", Outlet);
                        if (stage == "run") previous.Run("AcceptWatershed", "");
                        source = previous.Folder;
                    }
                    stages[stage] = source;
                }
            Folder = Path.Combine(GeoWEPP, "Projects", name + Guid.NewGuid().ToString("N").Substring(0, 6));
            Directory.CreateDirectory(Folder);
            foreach (string dir in Directory.GetDirectories(source, "*", SearchOption.AllDirectories))
                Directory.CreateDirectory(dir.Replace(source, Folder));
            foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
                File.Copy(file, file.Replace(source, Folder));
            // The document names its layers' files by full path: point them at the copy.
            File.Move(Path.Combine(Folder, Path.GetFileName(DocumentOf(source))), DocumentPath);
            File.WriteAllText(DocumentPath, File.ReadAllText(DocumentPath).Replace(source + "/", Folder + "/"));
        }

        static string DocumentOf(string folder) { return Directory.GetFiles(folder, "*.mxd").Single(); }

        public string DocumentPath { get { return Path.Combine(Folder, "Valley_GeoWEPP_Project.mxd"); } }

        public string FilePath(string name) { return Path.Combine(Folder, name); }

        /// <summary>The document's lines after its comment line.</summary>
        public string[] Document { get { return File.ReadAllLines(DocumentPath).Skip(1).ToArray(); } }

        /// <summary>The classes listed under a layer of the document.</summary>
        public string[] Classes(string layer)
        {
            return Document.SkipWhile(l => !l.StartsWith("layer\t" + layer + "\t")).Skip(1).TakeWhile(l => l.StartsWith("class")).ToArray();
        }

        /// <summary>Runs a command of the add-in with ArcMap; returns what ArcMap and the programs it started printed.</summary>
        public string Run(string command, string point, params string[] answers)
        {
            return Drive(Path.Combine(AddInHost.RepoRoot, "build", "ArcMap", "ArcMap.exe"), "\"" + DocumentPath + "\" " + command + " " + point, answers);
        }

        /// <summary>
        /// Runs a program and answers each window it opens, in order, with actions separated by
        /// "; ": "click NAME" clicks its control named NAME, "type OLD NEW" replaces a box's text
        /// OLD with NEW, anything else or no answer presses Enter.
        /// </summary>
        string Drive(string program, string args, params string[] answers)
        {
            var queue = new Queue<string>(answers);
            // Top-level windows, untitled ones too; those there before the program are not its own.
            const string TopLevel = "search --maxdepth 1 --onlyvisible --name \"\"";
            var handled = new HashSet<string>(Xdotool(TopLevel));
            var start = new ProcessStartInfo("mono", "\"" + program + "\" " + args)
            { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = program.EndsWith("ArcMap.exe") ? Folder : Path.GetDirectoryName(program) };
            using (Process p = Process.Start(start))
            {
                var output = p.StandardOutput.ReadToEndAsync();
                DateTime deadline = DateTime.Now.AddMinutes(3);
                while (!p.WaitForExit(400) && DateTime.Now < deadline)
                    foreach (string window in Xdotool(TopLevel).Where(w => !handled.Contains(w)))
                    {
                        string title = Xdotool("getwindowname " + window).FirstOrDefault() ?? "";
                        handled.Add(window);
                        Titles.Add(title);
                        System.Threading.Thread.Sleep(700);
                        foreach (string action in (queue.Count > 0 ? queue.Dequeue() : "").Split(new[] { "; " }, StringSplitOptions.None))
                            if (action.StartsWith("type "))
                            {
                                string[] words = action.Split(' ');
                                string box = Find(words[1]);
                                Xdotool("mousemove --window " + box + " 3 3 click 1");
                                Xdotool("key --window " + box + " End " + string.Join(" ", Enumerable.Repeat("BackSpace", words[1].Length)));
                                Xdotool("type --window " + box + " " + words[2]);
                            }
                            else if (action.StartsWith("click "))
                                Xdotool("mousemove --window " + Find(action.Substring(6)) + " 3 3 click 1");
                            else
                                Xdotool("key --window " + window + " Return");
                        break;
                    }
                if (!p.HasExited) p.Kill();
                Assert.True(queue.Count == 0, "windows left unanswered; seen: " + string.Join(", ", Titles));
                return output.Result;
            }
        }

        /// <summary>The newest visible window (or control) named name.</summary>
        static string Find(string name)
        {
            for (int i = 0; i < 20; i++)
            {
                string window = Xdotool("search --onlyvisible --name \"^" + name + "$\"").LastOrDefault();
                if (window != null) return window;
                System.Threading.Thread.Sleep(250);
            }
            throw new System.Exception("no window named " + name);
        }

        static string[] Xdotool(string args)
        {
            var start = new ProcessStartInfo("xdotool", args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            using (Process p = Process.Start(start))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }
    }
}
