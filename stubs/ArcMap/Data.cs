// Stand-in for the ArcObjects data classes (rasters, raster workspaces, attribute tables) and the
// geoprocessor's ASCIIToRaster tool. A raster dataset is an ESRI ASCII grid file at the dataset's
// path: INTEGER rasters hold whole numbers, FLOAT rasters write every value with a decimal point.
// An INTEGER raster's first band has an attribute table (Value, Count; one row per value other than
// NODATA, ascending; row i is object id i); a FLOAT raster has none.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriDatasetType { esriDTRasterDataset }

    public interface IRow { object get_Value(int index); object[] Value { get; } }
    public interface ITable { int RowCount(object queryFilter); int FindField(string name); IRow GetRow(int oid); }
    public interface IRaster { }
    public interface IRasterBand { void HasTable(out bool hasTable); ITable AttributeTable { get; } }
    public interface IRasterBandCollection { IRasterBand Item(int index); }
    public interface IDataset { string Name { get; } void Delete(); }
    public interface IRasterDataset { }
    public interface IEnumDataset { IDataset Next(); }
    public interface IWorkspace { IEnumDataset get_Datasets(esriDatasetType type); }
    public interface IWorkspaceFactory { IWorkspace OpenFromFile(string path, int hWnd); }

    public class Row : IRow
    {
        internal object[] Values = new object[0];
        public object get_Value(int index) { return Values[index]; }
        public object[] Value { get { return Values; } }
    }
}

namespace ESRI.ArcGIS.DataSourcesRaster
{
    public interface IRasterWorkspace { IRasterDataset OpenRasterDataset(string name); }

    /// <summary>A raster: the grid file at Path, read when first asked for.</summary>
    public class Raster : IRaster, IRasterBandCollection, IRasterBand, ITable
    {
        internal string Path;
        List<Row> rows;

        /// <summary>
        /// Any index gives this same object as the band, unlike ArcObjects, where Item returns the
        /// band at that index.
        /// </summary>
        public IRasterBand Item(int index) { return this; }

        bool IsInteger
        {
            get { return !File.ReadAllLines(Path).Skip(6).Any(l => l.Contains(".")); }
        }

        public void HasTable(out bool hasTable) { hasTable = IsInteger; }

        public ITable AttributeTable { get { return IsInteger ? this : null; } }

        List<Row> Rows
        {
            get
            {
                if (rows == null)
                {
                    Grid g = Grid.Read(Path);
                    rows = g.Z.Cast<double>().Where(v => v != g.NoData).GroupBy(v => (int)v).OrderBy(x => x.Key)
                        .Select((x, i) => new Row { Values = new object[] { i, x.Key, x.Count() } }).ToList();
                }
                return rows;
            }
        }

        /// <summary>
        /// The query filter is ignored and every row is counted, whereas ArcObjects counts only the
        /// rows that match a non-null filter.
        /// </summary>
        public int RowCount(object queryFilter) { return Rows.Count; }
        public int FindField(string name) { return Array.IndexOf(new[] { "OBJECTID", "Value", "Count" }, name); }
        public IRow GetRow(int oid) { return Rows[oid]; }
    }

    public class RasterDatasetClass : IRasterDataset, IDataset
    {
        internal string Path;
        public string Name { get { return System.IO.Path.GetFileName(Path); } }
        public void Delete() { File.Delete(Path); }
    }

    /// <summary>A folder of raster files.</summary>
    public class RasterWorkspace : IWorkspace, IRasterWorkspace
    {
        internal string Folder;

        public IRasterDataset OpenRasterDataset(string name)
        {
            string path = System.IO.Path.Combine(Folder, name.Replace('\\', '/'));
            if (!File.Exists(path)) throw new COMException("The raster dataset " + name + " does not exist in " + Folder);
            return new RasterDatasetClass { Path = path };
        }

        public IEnumDataset get_Datasets(esriDatasetType type)
        {
            return new DatasetList(Directory.GetFiles(Folder).Select(f => new RasterDatasetClass { Path = f }));
        }
    }

    class DatasetList : IEnumDataset
    {
        readonly IEnumerator<IDataset> items;
        public DatasetList(IEnumerable<IDataset> items) { this.items = items.GetEnumerator(); }
        public IDataset Next() { return items.MoveNext() ? items.Current : null; }
    }

    [Guid("4C91D96B-3390-11D2-8D25-0000F8780535")]
    public class RasterWorkspaceFactoryClass : IWorkspaceFactory
    {
        public IWorkspace OpenFromFile(string path, int hWnd)
        {
            string folder = System.IO.Path.GetFullPath(path.Replace('\\', '/'));
            if (!Directory.Exists(folder)) throw new COMException("The raster workspace " + path + " does not exist");
            return new RasterWorkspace { Folder = folder };
        }
    }

    public class RasterWorkspaceFactory : RasterWorkspaceFactoryClass { }
}

namespace ESRI.ArcGIS.ConversionTools
{
    public class ASCIIToRaster
    {
        public object in_ascii_file { get; set; }
        public object out_raster { get; set; }
        public object data_type { get; set; }
    }
}

namespace ESRI.ArcGIS.Geoprocessor
{
    public class Geoprocessor
    {
        /// <summary>Runs the ASCIIToRaster tool: writes the grid as an INTEGER or FLOAT raster at
        /// the output path. Inside ArcMap it adds the output to the focus map, named after the file.</summary>
        public object Execute(ESRI.ArcGIS.ConversionTools.ASCIIToRaster tool, ESRI.ArcGIS.esriSystem.ITrackCancel trackCancel)
        {
            // The trackCancel argument is unused and the output path string is returned, where
            // ArcGIS returns a geoprocessing result object from Execute.
            string input = tool.in_ascii_file.ToString().Replace('\\', '/');
            string output = Path.GetFullPath(tool.out_raster.ToString().Replace('\\', '/'));
            bool integer = !"FLOAT".Equals(tool.data_type);
            Grid g = Grid.Read(input);
            var lines = new List<string> { "ncols " + g.Cols, "nrows " + g.Rows, "xllcorner " + Text(g.Xll), "yllcorner " + Text(g.Yll),
                "cellsize " + Text(g.CellSize), "NODATA_value " + Text(g.NoData) };
            for (int r = 0; r < g.Rows; r++)
                lines.Add(string.Join(" ", Enumerable.Range(0, g.Cols).Select(c => g.Z[r, c] == g.NoData ? Text(g.NoData)
                    : integer ? ((int)Math.Round(g.Z[r, c])).ToString(CultureInfo.InvariantCulture) : g.Z[r, c].ToString("0.0##", CultureInfo.InvariantCulture))));
            File.WriteAllLines(output, lines);
            var app = ESRI.ArcGIS.Framework.AppRef.Running;
            if (app != null)
            {
                var layer = new ESRI.ArcGIS.Carto.RasterLayerClass();
                layer.Open(output);
                app.MxDocument.AddLayer(layer);
            }
            return output;
        }

        static string Text(double v) { return v.ToString(CultureInfo.InvariantCulture); }
    }
}

namespace ESRI.ArcGIS.esriSystem
{
    public interface ITrackCancel { }
}

namespace ESRI.ArcGIS
{
    public enum ProductCode { Engine, Desktop, EngineOrDesktop }

    public static class RuntimeManager
    {
        /// <summary>
        /// Always true in this stub; in ArcGIS, Bind returns false when the runtime for the product
        /// cannot be bound.
        /// </summary>
        public static bool Bind(ProductCode product) { return true; }
    }
}
