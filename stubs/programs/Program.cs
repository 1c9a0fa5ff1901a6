// Entry of the stand-ins for the outside programs (TOPAZ, WEPP, the PRISM tool, the report
// viewer). The build copies this one program under each of their names; it does the work of
// the name it was started as.
using System;
using System.IO;
using System.Reflection;

class Program
{
    static int Main(string[] args)
    {
        string name = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location).ToLowerInvariant();
        switch (name)
        {
            case "demanly": case "dednm": case "rasfor": case "raspro": case "convdem": case "utms":
                return Topaz.Run(name);
            case "climport": case "topwepp2": case "topwepp4": case "weppwin":
                return Wepp.Run(name, args);
            case "gwprism": case "showreports":
                return Tools.Run(name);
        }
        Console.Error.WriteLine("unknown stand-in name " + name);
        return 1;
    }
}
