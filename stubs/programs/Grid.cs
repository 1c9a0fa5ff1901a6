// Part of the stand-ins for TOPAZ and WEPP: the ESRI ASCII grids they read and write.
using System;
using System.Globalization;
using System.IO;
using System.Linq;

class Grid
{
    public int Cols, Rows;
    public double Xll, Yll, CellSize, NoData;
    public double[,] Z;

    public Grid(Grid shape, double fill)
    {
        Cols = shape.Cols; Rows = shape.Rows; Xll = shape.Xll; Yll = shape.Yll;
        CellSize = shape.CellSize; NoData = shape.NoData;
        Z = new double[Rows, Cols];
        for (int r = 0; r < Rows; r++)
            for (int c = 0; c < Cols; c++)
                Z[r, c] = fill;
    }

    Grid() { }

    /// <summary>Reads an ESRI ASCII grid: six header lines, then the rows from north to south.</summary>
    public static Grid Read(string path)
    {
        string[] lines = File.ReadAllLines(path);
        var g = new Grid();
        for (int i = 0; i < 6; i++)
        {
            string[] kv = lines[i].Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            double v = double.Parse(kv[1], CultureInfo.InvariantCulture);
            switch (kv[0].ToLowerInvariant())
            {
                case "ncols": g.Cols = (int)v; break;
                case "nrows": g.Rows = (int)v; break;
                case "xllcorner": g.Xll = v; break;
                case "yllcorner": g.Yll = v; break;
                case "cellsize": g.CellSize = v; break;
                case "nodata_value": g.NoData = v; break;
            }
        }
        g.Z = new double[g.Rows, g.Cols];
        var values = lines.Skip(6).SelectMany(l => l.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)).ToArray();
        for (int r = 0; r < g.Rows; r++)
            for (int c = 0; c < g.Cols; c++)
                g.Z[r, c] = double.Parse(values[r * g.Cols + c], NumberStyles.Float, CultureInfo.InvariantCulture);
        return g;
    }

    /// <summary>Writes the grid with the header keywords in upper case (as TOPAZ) or lower case
    /// (as WEPP), and single spaces between values.</summary>
    public void Write(string path, bool lowerCase)
    {
        using (var w = new StreamWriter(path))
        {
            string[] keys = { "ncols", "nrows", "xllcorner", "yllcorner", "cellsize", "NODATA_value" };
            double[] vals = { Cols, Rows, Xll, Yll, CellSize, NoData };
            for (int i = 0; i < 6; i++)
                w.WriteLine((lowerCase ? keys[i].ToLowerInvariant() : keys[i]) + " " + Format(vals[i]));
            for (int r = 0; r < Rows; r++)
                w.WriteLine(string.Join(" ", Enumerable.Range(0, Cols).Select(c => Format(Z[r, c]))));
        }
    }

    static string Format(double v)
    {
        return Math.Round(v, 3).ToString("0.###", CultureInfo.InvariantCulture);
    }

    public bool IsData(int r, int c)
    {
        return r >= 0 && c >= 0 && r < Rows && c < Cols && Z[r, c] != NoData;
    }

    /// <summary>Row and column of the cell holding a map point; (-1, -1) off the grid.</summary>
    public int[] CellOf(double x, double y)
    {
        int c = (int)Math.Floor((x - Xll) / CellSize);
        int r = Rows - 1 - (int)Math.Floor((y - Yll) / CellSize);
        return r >= 0 && c >= 0 && r < Rows && c < Cols ? new[] { r, c } : new[] { -1, -1 };
    }
}
