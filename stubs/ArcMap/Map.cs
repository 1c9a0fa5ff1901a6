// Stand-in for the ArcObjects map classes and the ArcMap application: layers, the map, the unique
// value renderer, colours and symbols, the display transformation (pixel (x, y) is map point
// (x, y)), the document and IObjectFactory. All in memory; the document file (.mxd) is a plain text
// listing of the layers, their files and renderer classes (value, label, colour), written by
// SaveDocument / SaveAsDocument, kept current while ArcMap is open, and read back when opened.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geometry
{
    public interface IPoint { double X { get; } double Y { get; } }
    public class Point : IPoint { public double X { get; set; } public double Y { get; set; } }
}

namespace ESRI.ArcGIS.Display
{
    public interface IColor { int RGB { get; set; } }
    public interface IRgbColor : IColor { }
    public class RgbColor : IRgbColor { public int RGB { get; set; } }
    public interface ISymbol { }
    public interface ISimpleFillSymbol : ISymbol { IColor Color { get; set; } }
    public class SimpleFillSymbol : ISimpleFillSymbol { public IColor Color { get; set; } }
    public interface IDisplayTransformation { IPoint ToMapPoint(int x, int y); }
    public interface IAppDisplay { IDisplayTransformation DisplayTransformation { get; } }

    public class AppDisplay : IAppDisplay, IDisplayTransformation
    {
        public IDisplayTransformation DisplayTransformation { get { return this; } }
        /// <summary>
        /// Pixel coordinates come back unchanged as map coordinates, while ArcMap converts them
        /// through the display's current extent and scale.
        /// </summary>
        public IPoint ToMapPoint(int x, int y) { return new Point { X = x, Y = y }; }
    }
}

namespace ESRI.ArcGIS.Carto
{
    public interface ILayer { string Name { get; set; } }
    public interface IRasterRenderer { IRaster Raster { get; set; } void Update(); }
    public interface IRasterLayer : ILayer
    {
        void CreateFromDataset(IRasterDataset dataset);
        IRaster Raster { get; }
        IRasterRenderer Renderer { get; set; }
        string FilePath { get; }
        bool Valid { get; }
    }
    public interface IDataLayer2 { void Disconnect(); }
    public interface IActiveView { void Refresh(); }
    public interface IMap
    {
        string Name { get; }
        int LayerCount { get; }
        ILayer get_Layer(int index);
        void DeleteLayer(ILayer layer);
    }
    public interface IMapDocument { }
    public interface IDocumentInfo2 { string Path { get; } }

    public interface IRasterUniqueValueRenderer
    {
        int HeadingCount { get; set; }
        void set_Heading(int heading, string text);
        void set_ClassCount(int heading, int count);
        string Field { get; set; }
        void AddValue(int heading, int cls, object value);
        void set_Label(int heading, int cls, string label);
        void set_Symbol(int heading, int cls, ISymbol symbol);
    }

    /// <summary>One heading of classes, each a value, a label and the colour of its symbol.</summary>
    public class RasterUniqueValueRenderer : IRasterUniqueValueRenderer, IRasterRenderer
    {
        internal class Class { public object Value; public string Label; public int Rgb; }
        internal List<Class> Classes = new List<Class>();
        public int HeadingCount { get; set; }
        public string Field { get; set; }
        public IRaster Raster { get; set; }
        public void Update() { }
        /// <summary>
        /// The heading text is dropped, and every heading argument in this class is ignored, so the
        /// stub keeps one list of classes, whereas ArcObjects keeps classes per heading.
        /// </summary>
        public void set_Heading(int heading, string text) { }
        public void set_ClassCount(int heading, int count)
        {
            while (Classes.Count < count) Classes.Add(new Class());
            Classes.RemoveRange(count, Classes.Count - count);
        }
        public void AddValue(int heading, int cls, object value) { Classes[cls].Value = value; }
        public void set_Label(int heading, int cls, string label) { Classes[cls].Label = label; }
        /// <summary>
        /// Only the colour is kept, and a symbol that is not an ISimpleFillSymbol throws
        /// InvalidCastException, while ArcObjects accepts any symbol.
        /// </summary>
        public void set_Symbol(int heading, int cls, ISymbol symbol) { Classes[cls].Rgb = ((ISimpleFillSymbol)symbol).Color.RGB; }
    }

    /// <summary>A raster layer on the grid file of its dataset.</summary>
    public class RasterLayerClass : IRasterLayer, IDataLayer2
    {
        string name;
        IRasterRenderer renderer;
        internal Map Map;
        readonly Raster raster = new Raster();

        internal void Open(string path)
        {
            raster.Path = System.IO.Path.GetFullPath(path.Replace('\\', '/'));
            name = System.IO.Path.GetFileName(raster.Path);
        }

        public void CreateFromDataset(IRasterDataset dataset) { Open(((RasterDatasetClass)dataset).Path); }
        public string Name { get { return name; } set { name = value; Map?.Changed(); } }
        public IRaster Raster { get { return raster; } }
        public string FilePath { get { return raster.Path; } }
        public bool Valid { get { return raster.Path != null && File.Exists(raster.Path); } }
        public IRasterRenderer Renderer { get { return renderer; } set { renderer = value; Map?.Changed(); } }
        /// <summary>
        /// Does nothing in this stub; in ArcObjects, Disconnect releases the layer's connection to
        /// its data source.
        /// </summary>
        public void Disconnect() { }
    }

    /// <summary>The layers of a map, the top one first.</summary>
    public class Map : IMap, IActiveView
    {
        internal readonly List<ILayer> Layers = new List<ILayer>();
        internal MxDocumentClass Document;
        /// <summary>
        /// Fixed at Layers in this stub, while an ArcMap map can be given another name.
        /// </summary>
        public string Name { get { return "Layers"; } }
        public int LayerCount { get { return Layers.Count; } }
        public ILayer get_Layer(int index) { return Layers[index]; }
        /// <summary>
        /// Does nothing here, while ArcMap redraws the view.
        /// </summary>
        public void Refresh() { }

        internal void Add(ILayer layer)
        {
            Layers.Insert(0, layer);
            if (layer is RasterLayerClass raster) raster.Map = this;
            Changed();
        }

        public void DeleteLayer(ILayer layer)
        {
            Layers.Remove(layer);
            Changed();
        }

        internal void Changed() { Document?.Changed(); }
    }
}

namespace ESRI.ArcGIS.Framework
{
    public interface ICommandItem { }
    public interface IDockableWindowManager { }
    public interface IDocument { IApplication Parent { get; } }
    public interface IObjectFactory { object Create(string progID); }
    public interface IApplication
    {
        IDocument Document { get; }
        ICommandItem CurrentTool { get; set; }
        bool Visible { get; set; }
        void SaveDocument(string saveAsPath);
        void SaveAsDocument(string saveAsPath, bool saveAsCopy);
        void OpenDocument(string path);
        void Shutdown();
    }

    /// <summary>The ArcMap application: its one document and the classes it makes by name.</summary>
    public class Application : IApplication, IMxApplication, IObjectFactory
    {
        internal readonly MxDocumentClass MxDocument;
        public Application(MxDocumentClass document) { MxDocument = document; }
        public IDocument Document { get { return MxDocument; } }
        public ICommandItem CurrentTool { get; set; }
        public bool Visible { get; set; }
        public IAppDisplay Display { get; } = new AppDisplay();

        public void SaveDocument(string saveAsPath)
        {
            if (saveAsPath != null) MxDocument.Path = System.IO.Path.GetFullPath(saveAsPath.Replace('\\', '/'));
            MxDocument.Write();
        }

        /// <summary>
        /// saveAsCopy is ignored, so even a copy moves the document's path to the new file, while
        /// ArcMap keeps the open document's path when it saves a copy.
        /// </summary>
        public void SaveAsDocument(string saveAsPath, bool saveAsCopy) { SaveDocument(saveAsPath); }

        public void OpenDocument(string path) { MxDocument.Read(path); }

        public void Shutdown()
        {
            Console.Write(MxDocument.Contents());
            Environment.Exit(0);
        }

        static readonly Dictionary<string, Type> Classes = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase)
        {
            { "esriCarto.RasterLayer", typeof(RasterLayerClass) }, { "esriCarto.RasterUniqueValueRenderer", typeof(RasterUniqueValueRenderer) },
            { "esriDisplay.RgbColor", typeof(RgbColor) }, { "esriDisplay.SimpleFillSymbol", typeof(SimpleFillSymbol) },
        };

        /// <summary>Makes the class named by its ProgID or by its class GUID in braces.</summary>
        public object Create(string progID)
        {
            Type type;
            // Only the four ProgIDs in Classes, or the braced GUID of a class in this assembly
            // that carries a Guid attribute, can be made here; anything else throws COMException.
            if (!Classes.TryGetValue(progID, out type))
                type = typeof(Application).Assembly.GetTypes().FirstOrDefault(t => t.GUID.ToString("B").Equals(progID, StringComparison.OrdinalIgnoreCase)
                    && t.IsDefined(typeof(System.Runtime.InteropServices.GuidAttribute), false));
            if (type == null) throw new System.Runtime.InteropServices.COMException("Invalid class string " + progID);
            return Activator.CreateInstance(type);
        }
    }

    /// <summary>The running ArcMap application, when this process is ArcMap.</summary>
    public static class AppRef
    {
        public static Application Running { get; internal set; }
    }
}

namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IMxApplication { IAppDisplay Display { get; } }
    public interface IDocumentEvents_Event { }
    public interface IMxDocument
    {
        IMap FocusMap { get; }
        IActiveView ActivatedView { get; }
        void AddLayer(ILayer layer);
        void UpdateContents();
    }

    /// <summary>A map document; a new one starts ArcMap (an application) as its parent.</summary>
    public class MxDocumentClass : IMxDocument, IDocument, IMapDocument, IDocumentInfo2, IDocumentEvents_Event
    {
        readonly Map map = new Map();
        public MxDocumentClass()
        {
            map.Document = this;
            Parent = new Application(this);
        }

        public IApplication Parent { get; }
        public string Path { get; internal set; }
        public IMap FocusMap { get { return map; } }
        public IActiveView ActivatedView { get { return map; } }
        public void AddLayer(ILayer layer) { map.Add(layer); }
        /// <summary>
        /// Does nothing here, where ArcMap refreshes its table of contents.
        /// </summary>
        public void UpdateContents() { }

        internal void Changed()
        {
            if (Parent.Visible && Path != null) Write();
        }

        internal void Write()
        {
            var lines = new List<string> { "# GeoWEPP map document (ArcMap stand-in): layers from the top, their files and classes" };
            foreach (RasterLayerClass layer in map.Layers)
            {
                lines.Add("layer\t" + layer.Name + "\t" + layer.FilePath);
                if (layer.Renderer is RasterUniqueValueRenderer renderer)
                    foreach (var c in renderer.Classes)
                        lines.Add("class\t" + c.Value + "\t" + c.Label + "\t" + (c.Rgb & 255) + "," + (c.Rgb >> 8 & 255) + "," + (c.Rgb >> 16 & 255));
            }
            File.WriteAllLines(Path, lines);
        }

        /// <summary>Reads a document file written by Write.</summary>
        internal void Read(string path)
        {
            Path = System.IO.Path.GetFullPath(path);
            RasterUniqueValueRenderer renderer = null;
            foreach (string[] f in File.ReadAllLines(Path).Where(l => !l.StartsWith("#")).Select(l => l.Split('\t')))
                if (f[0] == "layer")
                {
                    var layer = new RasterLayerClass();
                    layer.Open(f[2]);
                    layer.Name = f[1];
                    map.Layers.Add(layer);
                    layer.Map = map;
                    renderer = null;
                }
                else if (f[0] == "class")
                {
                    var layer = (RasterLayerClass)map.Layers.Last();
                    if (renderer == null) layer.Renderer = renderer = new RasterUniqueValueRenderer();
                    int[] rgb = f[3].Split(',').Select(int.Parse).ToArray();
                    renderer.Classes.Add(new RasterUniqueValueRenderer.Class { Value = f[1], Label = f[2], Rgb = rgb[0] | rgb[1] << 8 | rgb[2] << 16 });
                }
        }

        internal string Contents()
        {
            var text = new System.Text.StringBuilder("Table of contents of " + Path + ":" + Environment.NewLine);
            foreach (RasterLayerClass layer in map.Layers)
            {
                text.AppendLine("  " + layer.Name + "  (" + layer.FilePath + ")");
                if (layer.Renderer is RasterUniqueValueRenderer renderer)
                    foreach (var c in renderer.Classes)
                        text.AppendLine("    " + c.Value + "  " + c.Label + "  " + (c.Rgb & 255) + "," + (c.Rgb >> 8 & 255) + "," + (c.Rgb >> 16 & 255));
            }
            return text.ToString();
        }
    }
}
