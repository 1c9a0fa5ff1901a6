/*
 * Writes two text files into a given folder, with paths built from the process's working
 * directory: cmd2.txt, a list of WEPP run settings and grid names, and GeoWEPPDirInfo.txt, a short
 * note of the GeoWEPP and WEPP directories. Both methods delete any existing file first, create it
 * empty, then write it. Both report failures through a message box instead of throwing.
 */
using System.IO;
using System.Windows.Forms;

namespace GEOWEPPInterface1
{
    class DirectoryWriter
    {
        /// <summary>
        /// This static initializer runs once, when the class is first used, so a later change of
        /// working directory does not change the paths these methods write.
        /// </summary>
        public static string path_text =
            Directory.GetCurrentDirectory(); //get directory for geowepp compatible with ArcGIS 10.1 or better


        public static void cmd2_writer(string target_folder)
        {
            try
            {
                string name = target_folder + "\\" + "cmd2.txt";
                string[] print_text =
                {
                    "Root = " + path_text + "\\WEPP\\",
                    "climate = \"Colorado\\CHEESMAN CO.cli\"",
                    "management = \"grass.rot\"",
                    "soil = \"KEITH.sol\"",
                    "channel = \"DITCH\"",
                    "channelWidth = 3",
                    "years = 2",
                    "SoilLossGrid",
                    "SedimentGrid",
                    "RunoffGrid",
                    "RunWatershed",
                    "RunFlowpaths",
                    "ManagementGrid = \"landcov.asc\"",
                    "SoilGrid = \"soilsmap.asc\"",
                    "end of file"
                };

                if (File.Exists(name))
                {
                    File.Delete(name);
                }

                // The stream from File.Create is closed at once because it holds the file
                // exclusively, and WriteAllLines could not open the same file while it stays open.
                var myFile = File.Create(name);
                myFile.Close();

                File.WriteAllLines(name, print_text);
            }
            catch
            {
                // Any exception in the steps above, such as a missing folder or a denied write,
                // ends here, so callers cannot tell that the file was not written.
                MessageBox.Show("Error writing WEPP path into cmd2.txt file");
            }
        }

        public static void DirFileWriter(string target_folder)
        {
            string name = target_folder + "\\" + "GeoWEPPDirInfo.txt";
            // Five lines are written: a heading, the base path, a blank line, a second heading,
            // and the base path with \WEPP appended.
            string[] print_text = {"GeoWEPP Directory:", path_text, "", "WEPP Directory", path_text + "\\WEPP"};

            try
            {
                StreamWriter streamWriter;
                if (File.Exists(name))
                {
                    File.Delete(name);
                }

                var myFile = File.Create(name);
                myFile.Close();
                streamWriter = new StreamWriter(name);
                // Writing directory path
                for (int i = 0; i < print_text.Length; i++)
                {
                    streamWriter.WriteLine(print_text[i]);
                }

                streamWriter.Close();
            }
            catch
            {
                MessageBox.Show("Error writing GeoWEPPDirInfo.txt");
            }
        }
    }
}
