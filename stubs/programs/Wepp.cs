// Stand-in for WEPP (climport, topwepp2, topwepp4, weppwin), the erosion model and its GIS
// interface programs, which are not to be had here.
// topwepp2 reads cmd2.txt, the subcatchments, dem.asc and the management, soil and climate files
// (a hill's management and soil come from the land-cover and soil grids cmd2.txt names, through
// the project's landusedb.txt and soilsdb.txt "value|file" lines, where there are such files),
// and writes weppshed.txt, topaz2wepp.txt, the hill and channel slope and project files, the loss
// grids wepploss.arc (offsite) and weppfloss.arc (onsite) and the run reports. Soil loss follows
// the DEM's slope (below a 4% gradient soil deposits: negative), scaled by the hill's management
// and soil "erosion factor" lines and the climate file's precipitation.
// topwepp4 "*.rot|*.sol hill 1" sets a hill's (0: every hill's) management or soil to the next
// matching file in name order. weppwin prints where it runs and the project it opens.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;

class Wepp
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static int Run(string name, string[] args)
    {
        switch (name)
        {
            case "climport":
                Console.WriteLine("climport: climate files " + string.Join(", ", Directory.GetFiles(".", "*.cli").Select(Path.GetFileName)));
                return 0;
            case "topwepp4":
                return TopWepp4(args[0], args[1]);
            case "weppwin":
                return WeppWin(args);
        }
        return TopWepp2();
    }

    /// <summary>A file in the current folder (or below the root given) named case-insensitively.</summary>
    public static string Find(string name, string root = ".")
    {
        string path = Path.Combine(root, name.Replace('\\', '/'));
        if (File.Exists(path)) return path;
        string dir = Path.GetDirectoryName(path);
        if (!Directory.Exists(dir)) return null;
        return Directory.GetFiles(dir).FirstOrDefault(f => string.Equals(Path.GetFileName(f), Path.GetFileName(path), StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>weppshed.txt as its lines; entries are "key[id] = "file"".</summary>
    static List<string> ReadShed()
    {
        return File.Exists("weppshed.txt") ? File.ReadAllLines("weppshed.txt").ToList() : new List<string>();
    }

    static string Entry(List<string> shed, string key, int id)
    {
        string line = shed.FirstOrDefault(l => l.StartsWith(key + "[" + id + "] = "));
        return line?.Substring(line.IndexOf('=') + 1).Trim().Trim('"');
    }

    static void SetEntry(List<string> shed, string key, int id, string file)
    {
        string line = key + "[" + id + "] = \"" + file + "\"";
        int at = shed.FindIndex(l => l.StartsWith(key + "[" + id + "] = "));
        if (at >= 0) shed[at] = line; else shed.Add(line);
    }

    static int[] Ids(Grid sub)
    {
        return sub.Z.Cast<double>().Where(v => v > 0 && v != sub.NoData).Select(v => (int)v).Distinct().OrderBy(v => v).ToArray();
    }

    static Grid Subcatchments()
    {
        return Grid.Read(Find("subwta.asc") ?? Find("SUBWTA.ARC"));
    }

    static int TopWepp4(string pattern, string hillText)
    {
        string key = pattern.EndsWith(".rot", StringComparison.OrdinalIgnoreCase) ? "management" : "soil";
        string[] files = Directory.GetFiles(".", pattern).Select(Path.GetFileName).OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToArray();
        if (files.Length == 0)
        {
            Console.Error.WriteLine("topwepp4: no " + pattern + " files");
            return 1;
        }
        List<string> shed = ReadShed();
        int hill = int.Parse(hillText);
        int[] ids = hill != 0 ? new[] { hill } : Ids(Subcatchments()).Where(id => id % 10 != 4).ToArray();
        foreach (int id in ids)
        {
            string current = Entry(shed, key, id);
            int at = Array.FindIndex(files, f => string.Equals(f, current, StringComparison.OrdinalIgnoreCase));
            string chosen = files[(at + 1) % files.Length];
            SetEntry(shed, key, id, chosen);
            Console.WriteLine("topwepp4: " + key + " of hill " + id + " set to " + chosen);
        }
        File.WriteAllLines("weppshed.txt", shed);
        return 0;
    }

    static int WeppWin(string[] args)
    {
        string weppDir = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetFullPath(Assembly.GetEntryAssembly().Location)));
        Console.WriteLine("weppwin: running in " + Path.GetDirectoryName(Path.GetFullPath(Assembly.GetEntryAssembly().Location)));
        if (args.Length == 0) return 0;
        string project = Find(Path.Combine("Data", "Projects", args[0]), weppDir);
        if (project == null)
        {
            Console.Error.WriteLine("weppwin: no project " + args[0]);
            return 1;
        }
        Console.WriteLine("weppwin: opening project " + project);
        foreach (string line in File.ReadAllLines(project).Where(l => l.StartsWith("Name") || l.Contains("File = ")))
            Console.WriteLine("  " + line.Trim());
        return 0;
    }

    /// <summary>The file a database ("value|file" lines) gives for the value most of the hill's
    /// cells hold in the grid cmd2.txt names; null without grid or database.</summary>
    static string FromGrid(Dictionary<string, string> cmd, string key, string database, Grid sub, int id)
    {
        string grid = cmd.ContainsKey(key) ? Find(cmd[key]) : null, db = Find(database);
        if (grid == null || db == null) return null;
        Grid g = Grid.Read(grid);
        string value = Enumerable.Range(0, g.Rows * g.Cols).Where(i => (int)sub.Z[i / g.Cols, i % g.Cols] == id)
            .GroupBy(i => g.Z[i / g.Cols, i % g.Cols]).OrderByDescending(x => x.Count()).First().Key.ToString(Inv);
        return File.ReadAllLines(db).Select(l => l.Split('|')).Where(f => f.Length == 2 && f[0] == value).Select(f => f[1].Trim()).FirstOrDefault();
    }

    static double ErosionFactor(string file)
    {
        string path = file == null ? null : Find(file);
        if (path == null) return 1;
        string line = File.ReadAllLines(path).FirstOrDefault(l => l.StartsWith("erosion factor"));
        return line == null ? 1 : double.Parse(line.Substring(line.IndexOf('=') + 1), Inv);
    }

    static int TopWepp2()
    {
        var cmd = new Dictionary<string, string>();
        foreach (string line in File.ReadAllLines(Find("cmd2.txt")).Where(l => l.Contains("=")))
            cmd[line.Substring(0, line.IndexOf('=')).Trim()] = line.Substring(line.IndexOf('=') + 1).Trim().Trim('"');
        Grid dem = Grid.Read("dem.asc"), sub = Subcatchments();
        int[] ids = Ids(sub);
        List<string> shed = ReadShed();
        shed.RemoveAll(l => l.StartsWith("climate ="));
        shed.Insert(0, "climate = \"" + cmd["climate"] + "\"");
        foreach (int id in ids)
        {
            if (Entry(shed, "management", id) == null) SetEntry(shed, "management", id, FromGrid(cmd, "ManagementGrid", "landusedb.txt", sub, id) ?? cmd["management"]);
            if (Entry(shed, "soil", id) == null) SetEntry(shed, "soil", id, FromGrid(cmd, "SoilGrid", "soilsdb.txt", sub, id) ?? cmd["soil"]);
        }
        File.WriteAllLines("weppshed.txt", shed);

        double precipitation = 500;
        string climate = Find(cmd["climate"], cmd["Root"]);
        if (climate != null)
            precipitation = File.ReadAllLines(climate).Where(l => !l.StartsWith("#") && l.Trim() != "")
                .Sum(l => double.Parse(l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Last(), Inv));
        else
            Console.Error.WriteLine("topwepp2: climate file " + cmd["climate"] + " not found, 500 mm a year taken");

        // Gradient of each cell towards its lowest neighbour, and cells from the channel.
        var gradient = new double[dem.Rows, dem.Cols];
        var toChannel = new int[dem.Rows, dem.Cols];
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
                if (dem.IsData(r, c))
                    foreach (int[] n in Neighbours(dem, r, c))
                        gradient[r, c] = Math.Max(gradient[r, c], (dem.Z[r, c] - dem.Z[n[0], n[1]]) / (dem.CellSize * Math.Sqrt((n[0] - r) * (n[0] - r) + (n[1] - c) * (n[1] - c))));
        var channelCellList = Enumerable.Range(0, dem.Rows * dem.Cols).Where(i => (int)sub.Z[i / dem.Cols, i % dem.Cols] % 10 == 4).ToList();
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
                if (sub.Z[r, c] > 0)
                    toChannel[r, c] = channelCellList.Min(i => Math.Max(Math.Abs(i / dem.Cols - r), Math.Abs(i % dem.Cols - c)));

        var onsite = new Grid(dem, dem.NoData);
        var offsite = new Grid(dem, dem.NoData);
        var hillLoss = new Dictionary<int, double>();
        var topaz2wepp = new List<string> { "TOPAZ   WEPP" };
        double cellHa = dem.CellSize * dem.CellSize / 10000;
        foreach (int id in ids)
        {
            var cells = Enumerable.Range(0, dem.Rows * dem.Cols).Where(i => (int)sub.Z[i / dem.Cols, i % dem.Cols] == id).ToList();
            double factor = precipitation / 500 * ErosionFactor(Entry(shed, "management", id)) * ErosionFactor(Entry(shed, "soil", id));
            double sum = 0;
            foreach (int i in cells)
            {
                int r = i / dem.Cols, c = i % dem.Cols;
                // Loss grows with the slope; where the slope eases below the cells above it, soil deposits.
                double above = Neighbours(dem, r, c).Where(n => dem.Z[n[0], n[1]] > dem.Z[r, c]).Select(n => gradient[n[0], n[1]]).DefaultIfEmpty(gradient[r, c]).Average();
                // Soil loss here is a fixed formula: it grows with the cell's gradient and with
                // how much that gradient eases below the cells above it, scaled by precipitation
                // and the erosion factors. WEPP itself computes loss from a process-based
                // simulation of weather, runoff and erosion, so these values only follow the slope
                // pattern.
                double loss = id % 10 == 4 ? 0 : Math.Round(factor * (30 * (gradient[r, c] - 0.04) + 80 * (gradient[r, c] - above)), 3);
                onsite.Z[r, c] = loss;
                offsite.Z[r, c] = loss > 0 ? Math.Round(loss / (1 + toChannel[r, c] / 5.0), 3) : loss;
                sum += offsite.Z[r, c] * cellHa;
            }
            hillLoss[id] = sum;
            double slope = cells.Average(i => gradient[i / dem.Cols, i % dem.Cols]);
            bool isChannel = id % 10 == 4;
            int channelCells = Enumerable.Range(0, dem.Rows * dem.Cols).Count(i => (int)sub.Z[i / dem.Cols, i % dem.Cols] == id / 10 * 10 + 4);
            if (!isChannel) topaz2wepp.Add(id + "   " + topaz2wepp.Count);
            double width = isChannel ? double.Parse(cmd["channelWidth"], Inv) : Math.Max(1, channelCells) * dem.CellSize;
            double length = isChannel ? cells.Count * dem.CellSize : cells.Count * dem.CellSize * dem.CellSize / width;
            string stem = (isChannel ? "chan_" : "hill_") + id;
            File.WriteAllLines(stem + ".slp", new[] { "97.3", "1", "180 " + F(width), "2 " + F(length), "0, " + F(slope) + " 1, " + F(slope) });
            WriteProject(stem, id, length, cmd["climate"], Entry(shed, "soil", id), Entry(shed, "management", id));
        }
        File.WriteAllLines("topaz2wepp.txt", topaz2wepp);
        onsite.Write("weppfloss.arc", true);
        offsite.Write("wepploss.arc", true);

        double area = ids.Sum(id => Enumerable.Range(0, dem.Rows * dem.Cols).Count(i => (int)sub.Z[i / dem.Cols, i % dem.Cols] == id)) * cellHa;
        double yield = hillLoss.Values.Sum();
        int years = int.Parse(cmd["years"]);
        File.WriteAllLines("summary.txt", new[] {
            "WEPP watershed simulation of " + years + " years, climate " + cmd["climate"],
            "Watershed area (ha): " + F(area),
            "Hillslopes: " + (topaz2wepp.Count - 1) + ", channels: " + ids.Count(id => id % 10 == 4),
            "Average onsite soil loss (t/ha/yr): " + F(onsite.Z.Cast<double>().Where(v => v != dem.NoData).Average()) });
        File.WriteAllLines("ww2output.txt", new[] {
            "WEPP WATERSHED SIMULATION (stand-in)", "",
            "     AVERAGE ANNUAL VALUES FOR WATERSHED",
            "Total precipitation (mm/yr): " + F(precipitation),
            "Sediment yield at the outlet (t/yr): " + F(yield),
            "Sediment yield per unit area (t/ha/yr): " + F(yield / area) });
        File.WriteAllLines("return_periods.txt", new[] { "Return period (yr)   Sediment yield (t)" }
            .Concat(new[] { 2, 5, 10, 20 }.Select(t => t + "   " + F(yield * (1 + Math.Log(t))))));
        // Each year's values are a straight ramp from the averages, reaching 1.2 times them in the
        // last year; for 10 years, year 5 gives 1.0 times. WEPP takes yearly values from its
        // simulated weather instead.
        File.WriteAllLines("ww2events.txt", new[] { "Year   Precipitation (mm)   Sediment yield (t)" }
            .Concat(Enumerable.Range(1, years).Select(y => y + "   " + F(precipitation * (0.8 + 0.4 * y / years)) + "   " + F(yield * (0.8 + 0.4 * y / years)))));
        File.WriteAllLines("ww2.prw", new[] { "Watershed run", "Climate = " + cmd["climate"] }
            .Concat(ids.Select(id => (id % 10 == 4 ? "Channel " : "Hillslope ") + id + " = " + (id % 10 == 4 ? "chan_" : "hill_") + id + ".prj")));
        Console.WriteLine("topwepp2: " + ids.Length + " hills and channels, sediment yield " + F(yield) + " t/yr");
        return 0;
    }

    static IEnumerable<int[]> Neighbours(Grid g, int r, int c)
    {
        for (int dr = -1; dr <= 1; dr++)
            for (int dc = -1; dc <= 1; dc++)
                if ((dr != 0 || dc != 0) && g.IsData(r + dr, c + dc)) yield return new[] { r + dr, c + dc };
    }

    static string F(double v)
    {
        return Math.Round(v, 3).ToString("0.###", Inv);
    }

    /// <summary>A WEPP project in the layout the task manager writes for channels.</summary>
    static void WriteProject(string stem, int id, double length, string climate, string soil, string management)
    {
        File.WriteAllLines(stem + ".prj", new[] {
            "#", "# WEPP project written by topwepp2", "#", "Version = 98.6", "Name = " + id, "Comments {",
            "Representative " + stem, "}", "Units = Metric", "Landuse = 1", "Length = " + F(length), "Profile {",
            "   File = default.slp", "}", "Climate {", "   File = \"" + climate + "\"", "}",
            "Soil {", "   Breaks = 0", "   default {", "      Distance = " + F(length), "      File = \"" + soil + "\"", "}", "}",
            "Management {", "   Breaks = 0", "   default {", "      Distance = " + F(length), "      File = \"" + management + "\"", "}", "}",
            "RunOptions {", "Version = 1", "SoilLossOutputType = 1", "SoilLossOutputFile = AutoName", "PlotFile = AutoName",
            "EventFile = AutoName", "FinalSummaryFile = AutoName", "SimulationYears = 2", "SmallEventByPass = 1", "}" });
    }
}
