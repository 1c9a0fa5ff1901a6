// Stand-ins for GWPrism.exe (the PRISM climate tool) and ShowReports.exe (the report viewer),
// which are not to be had here. GWPrism prints the folders and the outlet it reads from
// PRISM.PAR; ShowReports prints the name and text of each file in Reports/.
using System;
using System.IO;

class Tools
{
    public static int Run(string name)
    {
        if (name == "gwprism")
        {
            string[] par = File.ReadAllLines(Wepp.Find("PRISM.PAR"));
            Console.WriteLine("GWPrism: GeoWEPP folder " + par[0]);
            Console.WriteLine("GWPrism: WEPP folder " + par[1]);
            Console.WriteLine("GWPrism: outlet at " + par[2] + ", " + par[3]);
            return 0;
        }
        foreach (string report in Directory.GetFiles("Reports"))
        {
            Console.WriteLine("== " + Path.GetFileName(report));
            Console.WriteLine(File.ReadAllText(report));
        }
        return 0;
    }
}
