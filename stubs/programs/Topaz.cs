// Stand-in for TOPAZ (demanly, dednm, rasfor, raspro, convdem, utms), the terrain analysis
// programs, which are not to be had here. From dem.asc, csa.inp (critical source area in ha,
// minimum source channel length in m) and, for an outlet, tmpdem1.pnt ("Point: X Y") it writes
// FLOVEC.ARC (D8 flow directions, code 5 + 3 * row step + column step, rows counted southward),
// NETFUL.ARC (1 on channel cells, NODATA elsewhere) and SUBWTA.ARC (the outlet's watershed:
// channel ids ending in 4, hill ids ending in 1 to 3, 0 outside). Before the D8 directions it
// fills depressions in one priority-queue pass from the cells at the grid edge or beside NODATA:
// each cell is raised to the lowest level from which it drains off the grid, and flats get a
// tiny slope toward their outlet. All three grids follow from the filled surface; dem.asc stays.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

class Topaz
{
    readonly Grid dem;
    readonly int[,] next;      // index of the cell each cell drains to, -1 for none
    readonly int[,] code;
    const double FlatRise = 1e-4;   // m added per cell across a filled depression or flat

    Topaz(Grid dem)
    {
        this.dem = dem;
        FillDepressions();
        next = new int[dem.Rows, dem.Cols];
        code = new int[dem.Rows, dem.Cols];
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
            {
                next[r, c] = -1;
                code[r, c] = 5;
                if (!dem.IsData(r, c)) continue;
                double best = 0;
                for (int dr = -1; dr <= 1; dr++)
                    for (int dc = -1; dc <= 1; dc++)
                    {
                        if ((dr == 0 && dc == 0) || !dem.IsData(r + dr, c + dc)) continue;
                        double drop = (dem.Z[r, c] - dem.Z[r + dr, c + dc]) / Math.Sqrt(dr * dr + dc * dc);
                        if (drop > best)
                        {
                            best = drop;
                            next[r, c] = (r + dr) * dem.Cols + c + dc;
                            code[r, c] = 5 + 3 * dr + dc;
                        }
                    }
            }
    }

    void FillDepressions()
    {
        var done = new bool[dem.Rows, dem.Cols];
        var queue = new SortedSet<(double Z, int Index)>();
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
                for (int n = 0; n < 9 && dem.IsData(r, c) && !done[r, c]; n++)
                    if (!dem.IsData(r + n / 3 - 1, c + n % 3 - 1))
                    {
                        done[r, c] = true;
                        queue.Add((dem.Z[r, c], r * dem.Cols + c));
                    }
        while (queue.Count > 0)
        {
            var low = queue.Min;
            queue.Remove(low);
            int r = low.Index / dem.Cols, c = low.Index % dem.Cols;
            for (int dr = -1; dr <= 1; dr++)
                for (int dc = -1; dc <= 1; dc++)
                {
                    int rr = r + dr, cc = c + dc;
                    if (!dem.IsData(rr, cc) || done[rr, cc]) continue;
                    done[rr, cc] = true;
                    dem.Z[rr, cc] = Math.Max(dem.Z[rr, cc], low.Z + FlatRise);
                    queue.Add((dem.Z[rr, cc], rr * dem.Cols + cc));
                }
        }
    }

    public static int Run(string name)
    {
        if (name == "utms" || name == "convdem")
        {
            Console.WriteLine(name + ": outlet point kept as given in tmpdem1.pnt");
            return 0;
        }
        if (!File.Exists("dem.asc"))
        {
            Console.Error.WriteLine(name + ": dem.asc not found in " + Directory.GetCurrentDirectory());
            return 1;
        }
        var topaz = new Topaz(Grid.Read("dem.asc"));
        var flovec = new Grid(topaz.dem, 0);
        for (int r = 0; r < flovec.Rows; r++)
            for (int c = 0; c < flovec.Cols; c++)
                flovec.Z[r, c] = topaz.code[r, c];
        flovec.Write("FLOVEC.ARC", false);
        if (name == "demanly") return 0;

        string[] csa = File.ReadAllText("csa.inp").Split(new[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
        bool[,] channel = topaz.Network(double.Parse(csa[1], CultureInfo.InvariantCulture),
                                        double.Parse(csa[2], CultureInfo.InvariantCulture));
        var netful = new Grid(topaz.dem, topaz.dem.NoData);
        for (int r = 0; r < netful.Rows; r++)
            for (int c = 0; c < netful.Cols; c++)
                if (channel[r, c]) netful.Z[r, c] = 1;
        netful.Write("NETFUL.ARC", false);
        Console.WriteLine(name + ": channel network of " + channel.Cast<bool>().Count(b => b) + " cells");

        if (File.Exists("tmpdem1.pnt"))
        {
            string[] point = File.ReadAllLines("tmpdem1.pnt")[0].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int[] outlet = topaz.dem.CellOf(double.Parse(point[1], CultureInfo.InvariantCulture),
                                            double.Parse(point[2], CultureInfo.InvariantCulture));
            topaz.Subcatchments(channel, outlet).Write("SUBWTA.ARC", false);
            Console.WriteLine(name + ": subcatchments for the outlet at row " + outlet[0] + ", column " + outlet[1]);
        }
        return 0;
    }

    int Inflows(bool[,] mask, int r, int c)
    {
        int n = 0;
        for (int dr = -1; dr <= 1; dr++)
            for (int dc = -1; dc <= 1; dc++)
            {
                int rr = r + dr, cc = c + dc;
                if ((dr != 0 || dc != 0) && dem.IsData(rr, cc) && mask[rr, cc] && next[rr, cc] == r * dem.Cols + c) n++;
            }
        return n;
    }

    /// <summary>Channel cells: a drained area of at least csaHa, with source channels shorter
    /// than msclM before their first confluence removed.</summary>
    bool[,] Network(double csaHa, double msclM)
    {
        var acc = new int[dem.Rows, dem.Cols];
        var cells = new List<int>();
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
                if (dem.IsData(r, c)) { cells.Add(r * dem.Cols + c); acc[r, c] = 1; }
        foreach (int i in cells.OrderByDescending(i => dem.Z[i / dem.Cols, i % dem.Cols]))
        {
            int n = next[i / dem.Cols, i % dem.Cols];
            if (n >= 0) acc[n / dem.Cols, n % dem.Cols] += acc[i / dem.Cols, i % dem.Cols];
        }
        var channel = new bool[dem.Rows, dem.Cols];
        foreach (int i in cells)
            channel[i / dem.Cols, i % dem.Cols] = acc[i / dem.Cols, i % dem.Cols] * dem.CellSize * dem.CellSize / 10000.0 >= csaHa;

        var sources = cells.Where(i => channel[i / dem.Cols, i % dem.Cols] && Inflows(channel, i / dem.Cols, i % dem.Cols) == 0).ToList();
        var remove = new List<int>();
        foreach (int s in sources)
        {
            var link = new List<int>();
            double length = 0;
            int i = s;
            while (i >= 0 && channel[i / dem.Cols, i % dem.Cols] && (i == s || Inflows(channel, i / dem.Cols, i % dem.Cols) < 2))
            {
                link.Add(i);
                int n = next[i / dem.Cols, i % dem.Cols];
                if (n >= 0) length += dem.CellSize * (n / dem.Cols != i / dem.Cols && n % dem.Cols != i % dem.Cols ? Math.Sqrt(2) : 1);
                i = n;
            }
            bool endsAtConfluence = i >= 0 && channel[i / dem.Cols, i % dem.Cols];
            if (endsAtConfluence && length < msclM) remove.AddRange(link);
        }
        foreach (int i in remove) channel[i / dem.Cols, i % dem.Cols] = false;
        return channel;
    }

    /// <summary>The outlet's watershed split into channel links (id 10k + 4) and the hills
    /// draining to each: 10k + 1 above a source, 10k + 2 on the left bank, 10k + 3 on the right.</summary>
    Grid Subcatchments(bool[,] channel, int[] outlet)
    {
        var sub = new Grid(dem, 0);
        int outletIndex = outlet[0] * dem.Cols + outlet[1];
        if (outlet[0] < 0 || !channel[outlet[0], outlet[1]]) return sub;
        var inShed = new bool[dem.Rows, dem.Cols];
        var firstChannel = new int[dem.Rows, dem.Cols];
        var lastHill = new int[dem.Rows, dem.Cols];
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
            {
                firstChannel[r, c] = -1;
                lastHill[r, c] = -1;
                int prev = -1, i = r * dem.Cols + c;
                while (i >= 0 && i != outletIndex) { if (firstChannel[r, c] < 0 && channel[i / dem.Cols, i % dem.Cols]) { firstChannel[r, c] = i; lastHill[r, c] = prev; } prev = i; i = next[i / dem.Cols, i % dem.Cols]; }
                if (i == outletIndex && dem.IsData(r, c))
                {
                    inShed[r, c] = true;
                    if (firstChannel[r, c] < 0) { firstChannel[r, c] = outletIndex; lastHill[r, c] = prev; }
                }
            }

        var shedChannel = new bool[dem.Rows, dem.Cols];
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
                shedChannel[r, c] = inShed[r, c] && channel[r, c];
        var link = new int[dem.Rows, dem.Cols];
        var isSourceLink = new List<bool> { false };
        var head = new List<int> { -1 };
        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
            {
                int inflows = shedChannel[r, c] ? Inflows(shedChannel, r, c) : 1;
                if (inflows == 1) continue;
                int k = head.Count;
                head.Add(r * dem.Cols + c);
                isSourceLink.Add(inflows == 0);
                int i = r * dem.Cols + c;
                do
                {
                    link[i / dem.Cols, i % dem.Cols] = k;
                    if (i == outletIndex) break;
                    i = next[i / dem.Cols, i % dem.Cols];
                } while (i >= 0 && shedChannel[i / dem.Cols, i % dem.Cols] && Inflows(shedChannel, i / dem.Cols, i % dem.Cols) == 1);
            }

        for (int r = 0; r < dem.Rows; r++)
            for (int c = 0; c < dem.Cols; c++)
            {
                if (!inShed[r, c]) continue;
                if (shedChannel[r, c]) { sub.Z[r, c] = 10 * link[r, c] + 4; continue; }
                int ch = firstChannel[r, c], from = lastHill[r, c];
                int cr = ch / dem.Cols, cc = ch % dem.Cols, k = link[cr, cc];
                int fr = (code[cr, cc] - 5 + 4) / 3 - 1, fc = code[cr, cc] - 5 - 3 * fr;
                if (fr == 0 && fc == 0) fr = 1;
                int vr = from / dem.Cols - cr, vc = from % dem.Cols - cc;
                int cross = fr * vc - fc * vr;
                if (cross == 0 && !(isSourceLink[k] && head[k] == ch))
                    for (int dr = -1; dr <= 1; dr++)          // the side of the channel's entry into ch
                        for (int dc = -1; dc <= 1; dc++)
                            if ((dr != 0 || dc != 0) && dem.IsData(cr + dr, cc + dc) && shedChannel[cr + dr, cc + dc]
                                && link[cr + dr, cc + dc] == k && next[cr + dr, cc + dc] == ch)
                                cross = dc * vr - dr * vc;
                int side = cross > 0 ? 2 : cross < 0 ? 3 : (isSourceLink[k] && head[k] == ch ? 1 : 2);
                sub.Z[r, c] = 10 * k + side;
            }
        return sub;
    }
}
