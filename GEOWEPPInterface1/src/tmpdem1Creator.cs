using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GWMeat;

namespace GEOWEPPInterface1
{
    class tmpdem1Creator
    {
        /// <summary>
        /// Create input input file tmpdem1.dat into the project directory
        ///
        /// Need dem_ascII_file which is the original ascII file(Name,MinX,MinY, cellsize, NODATA...).
        /// This function converts the digital elevation matrix in the file into WEPP format.
        ///                     i.e from     Name,MinX,MinY,cellsize,NoDATA...|n
        ///                                               to
        /// Name|n
        /// icol ,nrow , -9999 ,  9999 , 0 , 0 |n 
        /// nodata, nodata, nodata,.......| nodata+1, ...|n
        /// 
        /// where icol and nrow=number or cols and rows, -9999 and 9999 denote xmin and ymax, 0 and 0 denote smallest and largest value, repectively.
        /// 
        /// </summary>
        /// <param name="DEM_ASCII_file">DEM ascII file</param>
        /// <param name="project_location">project directory where tmpdem1.dat would be created</param>
        public static void createInput(string DEM_ASCII_file, string project_location)
        {
            try
            {

                // FormatDEMFile shows its own error and passes it on, so GWMeat does not run
                // when dem.asc could not be written.
                FormatDEMFile(DEM_ASCII_file, project_location);



                GWMeat.GWMeat gwmeat = new GWMeat.GWMeat();

                gwmeat.CreateTMPDEM1DAT(project_location + "\\");

            }
            catch (Exception ex)
            {
                MessageBox.Show("Error copying and renaming file to 'tmpdem1.dat'\n " + ex.Message);
            }
        }

        /// <summary>
        /// Expects the six-line ESRI ASCII grid header: ncols on line one, nrows on line two and
        /// NODATA_value on line six. Grid rows must then follow one per text line. On error a
        /// message box is shown, no dem.asc is written and the error goes on to the caller.
        /// </summary>
        private static void FormatDEMFile(string DEM_ASCII_file, string project_location)
        {
            try
            {
                //read each line in file into string array of string
                string[] content = File.ReadAllLines(DEM_ASCII_file);

                //get required values for reformatting
                string icol = GetFirstSixLineValue(content[0]);
                string nrow = GetFirstSixLineValue(content[1]);
                string nodata = GetFirstSixLineValue(content[5]);

                //replace value with -9999 in the digital elevation matrix
                if (nodata.ToUpper().Contains('E'))
                {
                    // Keeps the header keyword and replaces only the value. For example,
                    // "NODATA_value -1E+30" becomes "NODATA_value    -9999".
                    content[5] = content[5].Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)[0] + "    -9999";
                }



                // A header value such as "100.0" throws FormatException here.
                int cols = Convert.ToInt32(icol);
                int rows = Convert.ToInt32(nrow);


                //replace scientific notation with "-9999" value to avoid conversion errors
                //in WEPP
                string tempcontent;
                string[] linecontent;
                // Tokens past cols are dropped, and a row with fewer than cols tokens throws.
                // Lines after the last grid row are left as read.
                for (int i = 0; i < rows; i++)
                {
                    tempcontent = content[i + 6];
                    content[i + 6] = "";
                    linecontent = tempcontent.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int j = 0; j < cols; j++)
                    {
                        // Any cell containing E or e becomes -9999, including a valid elevation
                        // written as 1.5E+02.
                        if (linecontent[j].ToUpper().Contains('E'))
                        {
                            linecontent[j] = "-9999";
                        }
                        if (j < cols - 1)
                            content[i + 6] += linecontent[j] + " ";
                        else
                            content[i + 6] += linecontent[j];
                    }
                }


                //write the reformatted array of element back to file
                //very memory intensive
                string output = Path.Combine(project_location, "dem.asc");
                if (File.Exists(output)) File.Delete(output);
                File.WriteAllLines(output, content);

            }
            catch (Exception ex)
            {
                MessageBox.Show("Error formating input DEM file to correct format\n " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Splits on spaces only, so a tab-separated header line or a line with a single token
        /// throws here.
        /// </summary>
        private static string GetFirstSixLineValue(string line)
        {
            var content = line.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            return content[1];
        }
    }
}
