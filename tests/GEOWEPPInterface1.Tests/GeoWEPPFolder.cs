using System;
using System.IO;
using System.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GEOWEPPInterface1.Tests
{
    /// <summary>
    /// A temporary copy of the built GeoWEPP folder, made the current directory before the launcher
    /// records it (once a process), as the launcher's start command does.
    /// </summary>
    static class GeoWEPPFolder
    {
        public static readonly string Path = Make();

        static string Make()
        {
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(System.IO.Path.Combine(root, "GeoWEPP.sln"))) root = System.IO.Path.GetDirectoryName(root.TrimEnd('/'));
            string source = System.IO.Path.Combine(root, "build", "GeoWEPP");
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "geowepp" + Guid.NewGuid().ToString("N").Substring(0, 8));
            foreach (string dir in Directory.GetDirectories(source, "*", SearchOption.AllDirectories).Where(d => !d.Contains("/Projects/")))
                Directory.CreateDirectory(dir.Replace(source, folder));
            foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories).Where(d => !d.Contains("/Projects/")))
                File.Copy(file, file.Replace(source, folder));
            Directory.SetCurrentDirectory(folder);
            return folder;
        }

        public static string Example(string name) { return System.IO.Path.Combine(Path, "Example_data", "Valley", name); }

        public static string Project(string name) { return System.IO.Path.Combine(Path, "Projects", name); }

        /// <summary>The document's lines: layers from the top with their files, then their classes.</summary>
        public static string[] DocumentLines(string project)
        {
            return File.ReadAllLines(System.IO.Path.Combine(Project(project), project + "_GeoWEPP_Project.mxd")).Skip(1).ToArray();
        }
    }
}
