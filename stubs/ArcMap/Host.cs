// Stand-in for ArcMap, the GIS host program: "ArcMap.exe <document.mxd> <command class> [x y]"
// opens the document, loads the add-in that Config.esriaddinx beside it declares, hands the add-in's
// startup object the application as its hook, and runs the command as ArcMap would (a button's
// OnUpdate then OnClick, a tool's OnMouseDown at pixel (x, y)). While a form of the add-in is open
// it runs the Windows Forms message loop; at the end it prints the document's table of contents.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Framework;

static class Host
{
    [STAThread]
    static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.Error.WriteLine("usage: ArcMap.exe <document.mxd> <command class> [x y]");
            return 1;
        }
        var document = new MxDocumentClass();
        document.Read(args[0]);
        var app = (Application)document.Parent;
        AppRef.Running = app;
        app.Visible = true;

        string folder = Path.GetDirectoryName(Path.GetFullPath(Assembly.GetEntryAssembly().Location));
        XElement addIn = XDocument.Load(Path.Combine(folder, "Config.esriaddinx")).Descendants().First(e => e.Name.LocalName == "AddIn");
        XElement command = addIn.Descendants().FirstOrDefault(e => (string)e.Attribute("class") == args[1]);
        if (command == null)
        {
            Console.Error.WriteLine("ArcMap: the add-in declares no command " + args[1]);
            return 1;
        }
        Assembly library = Assembly.LoadFrom(Path.Combine(folder, (string)addIn.Attribute("library")));
        var startup = (AddInEntryPoint)Activator.CreateInstance(library.GetTypes().Single(t => t.IsDefined(typeof(StartupObjectAttribute), false)));
        startup.Connect(app);

        object instance = Activator.CreateInstance(library.GetType((string)addIn.Attribute("namespace") + "." + args[1], true));
        Console.WriteLine("ArcMap: " + command.Name.LocalName + " " + (string)command.Attribute("id"));
        if (instance is Button button)
            button.Click();
        else
            ((Tool)instance).MouseDown(int.Parse(args[2]), int.Parse(args[3]));
        if (System.Windows.Forms.Application.OpenForms.Count > 0)
            System.Windows.Forms.Application.Run();

        Console.Write(document.Contents());
        startup.Disconnect();
        return 0;
    }
}
