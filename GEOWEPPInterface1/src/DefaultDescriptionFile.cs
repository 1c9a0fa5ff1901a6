using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;

namespace GEOWEPPInterface1
{
    /// <summary>
    /// Builds default soil or land-cover grids and their description files from ESRI ASCII grids.
    /// The first six lines of each grid are header lines, and data rows start at index 6.
    /// </summary>
    class DefaultDescriptionFile
    {

        /// <summary>
        /// Method to create a default discription file when user does not upload one
        /// </summary>
        /// <param name="layerPath"></param>
        /// <param name="descriptionFileName"></param>
        /// <param name="projectDir"></param>
        public static void noDescriptionFile(string layerPath, string descriptionFileName, string projectDir)
        {
            // On any failure, such as a missing file or fewer than six lines, no description file
            // is written and a message says so.
            try
            {
                //Initalize a list<string> that stores unique values in soil/LC layer and output to txt file
                List<string> uniqueList = new List<string>();
                //Initialize a reader to access soil/LC layer
                string[] lines = File.ReadAllLines(layerPath);
                //Retrieve header information of soil/LC layer
                string row6 = lines[5];
                // checkString is the last token of the sixth header line, which is the NODATA
                // value. A cell is skipped when its text equals that token.
                string checkString = row6.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Last();
                //Read in soil/LC layer and collect cell values
                for (int i = 6; i < lines.Length; i++)
                {
                    string row = lines[i];
                    // Runs of spaces would otherwise produce empty tokens.
                    string[] linesplit = row.Split(new char[] { ' ' }).Where(val => !string.IsNullOrEmpty(val)).ToArray();
                    //if current layer type is soil, include comma after name
                    if (descriptionFileName == "soilsmap.txt")
                    {
                        for (int c = 0; c < linesplit.Length; c++)
                        {
                            // Soil entries have the form "3,,ASCII Code 3" and land-cover entries
                            // have the form "3 ASCII Code 3". Entries keep the order in which
                            // values first appear, scanning rows from top to bottom.
                            if (!uniqueList.Contains(linesplit[c] + ",,ASCII Code " + linesplit[c]) && linesplit[c] != checkString)
                            {
                                uniqueList.Add(linesplit[c] + ",,ASCII Code " + linesplit[c]);
                            }
                        }
                        Console.WriteLine(i);
                        continue;
                    }
                    //Compare soil/LC values to unique list
                    for (int c = 0; c < linesplit.Length; c++)
                    {
                        if (!uniqueList.Contains(linesplit[c] + " ASCII Code " + linesplit[c]) && linesplit[c] != checkString)
                        {
                            uniqueList.Add(linesplit[c] + " ASCII Code " + linesplit[c]);
                        }
                    }
                }
                //Convert unique list to string
                string[] outputString = new string[uniqueList.Count];
                uniqueList.CopyTo(outputString);
                //Write string to output file
                File.WriteAllLines(projectDir + @"\" + descriptionFileName, outputString);
            }
            catch
            {
                MessageBox.Show("Error occurred in creating default " + descriptionFileName + " file.");
                return;
            }
        }

        /// <summary>
        /// Creation of a uniform soil or landcover ASCII layer with all cells having values of 1, so 
        /// analysis has something to work with
        /// </summary>
        /// <param name="DEMpath"></param>
        /// <param name="ASCIItype"></param>
        /// <param name="projectDir"></param>
        public static void noASCIILayer(string DEMpath, string ASCIItype, string projectDir)
        {
            try
            {
                // The DEM header is copied unchanged, so the new grid keeps the DEM's size,
                // position and NODATA value.
                string[] ulines = File.ReadAllLines(DEMpath);
                string[] NoDataLines = new string[ulines.Length];
                for (int i = 0; i <= 5; i++)
                {
                    NoDataLines[i] = ulines[i];
                }
                // The row width comes from the first data row. Every row is written with that many
                // cells, and every cell, including DEM NODATA cells, becomes 1.
                var cellString = ulines[6];
                var Celllines = cellString.Split(new[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                //Create a uniform layer with all values = 1
                for (int i = 0; i < Celllines.Length; i++)
                {
                    Celllines[i] = "1";
                }

                for (int i = 6; i < ulines.Length; i++)
                {
                    var tString = "";
                    for (int j = 0; j < Celllines.Length; j++)
                    {
                        // Each row ends with a trailing space. For example, three columns give "1
                        // 1 1 ".
                        tString = tString + Celllines[j] + " ";
                    }
                    NoDataLines[i] = tString;
                }
                File.WriteAllLines(projectDir + @"\" + ASCIItype, NoDataLines);

            }
            catch
            {
                // On failure no grid is written and the description step is skipped.
                MessageBox.Show("Error occurred in creating default " + ASCIItype + " file.");
                return;
            }
            // Only soilsmap.asc and landcov.asc map to a description file name.
            string csvType = "";
            if (ASCIItype == "soilsmap.asc")
                csvType = "soilsmap.txt";
            if (ASCIItype == "landcov.asc")
                csvType = "landcov.txt";
            noDescriptionFile(projectDir + @"\" + ASCIItype, csvType, projectDir);
        }
    

    }
}
