using System;
using System.Linq;
using System.IO;


namespace GEOWEPPInterface1
{
    /// <summary>
    /// Reads legend files whose lines are split on ':'. Field 0 holds the class value, field 1
    /// holds "r,g,b" and field 2 holds the label, for example "3:255,0,0:Sand".
    /// </summary>
    class UVrenderer
    {

        /// <summary>
        /// Returns renderer color for a class from the legend file
        /// </summary>
        /// <param name="class_to_render"></param>
        /// <param name="legend_file"></param>
        /// <returns></returns>
        public static int[] rendererColor(string class_to_render, string legend_file)
        {
            
            int[] color = new int[3];

            string[] lines = System.IO.File.ReadAllLines (legend_file);

            // int.Parse throws unless class_to_render is integer text.
            int center_pixel = int.Parse(class_to_render);

            for (int i = 0; i < lines.Length; i++)
            {
                // The key field must equal the class, so class "1" does not take the line of
                // class 10; the first such line wins.
                if(lines[i].Split(':')[0] == class_to_render)
                {
                    string[] linesArray = lines[i].Split(':');
                    string remaining_line = linesArray[1];
                    string[] rgbs = remaining_line.Split(',');

                    for (int j = 0; j < 3; j++)
                    {
                        color[j] = int.Parse(rgbs[j]);
                    }
                    return color;
                }

            }

            //if class not found, just a random color when opting to not import a legend
            Random rnd = new Random();

            // The upper bound of Random.Next is exclusive, so each component is between 0 and 254.
            // An unmatched class gets a different colour on every call.
            color[0] = rnd.Next(0, 255);
            color[1] = rnd.Next(0, 255);
            color[2] = rnd.Next(0, 255);
           
            return color;
            
        }

       
        
        /// <summary>
        /// Returns the LC or soil type label for the legend
        /// </summary>
        /// <param name="class_to_render"></param>
        /// <param name="legend_file"></param>
        /// <returns></returns>
        public static string rendererLabel(string class_to_render, string legend_file)
        {
            string label_to_render;

            string[] lines = System.IO.File.ReadAllLines(legend_file);

            for (int i = 0; i < lines.Length; i++)
            {
                if (lines[i].Split(':')[0] == class_to_render)
                {
                    string[] line = lines[i].Split(new char[]{':'});
                    

                    label_to_render = line[2];
                    return label_to_render;
                }
            }
            label_to_render = "no label defined";
            return label_to_render;
        }

        /// <summary>
        /// Retrieves soil poperty labels for output to screen from SoilLoopUp/descriptor files
        /// </summary>
        /// <param name="class_to_render"></param>
        /// <param name="legend_file"></param>
        /// <returns></returns>
        public static string soilRendererLabel(string class_to_render, string legend_file)
        {
            string label_to_render;

            string[] lines = System.IO.File.ReadAllLines(legend_file);

            for (int i = 0; i < lines.Length; i++)
            {
                if (lines[i].Split(':')[0] == class_to_render)
                {
                    string[] line = lines[i].Split(new char[] { ':' });

                    label_to_render = line[2];
                    return label_to_render;
                }
            }
           label_to_render = "";
           return label_to_render;
        }

        /// <summary>
        /// An alternative to renedererColor, used for soil rendering
        /// </summary>
        /// <param name="class_to_render"></param>
        /// <param name="legend_file"></param>
        /// <returns></returns>
        public static int[] colorRenderer2(string class_to_render, string legend_file)
        {
            int[] color = new int[3];
            string[] lines = System.IO.File.ReadAllLines(legend_file);
            int inputValue = int.Parse(class_to_render);
            for (int i = 0; i < lines.Length; i++)
            {
                string[] linesArray = lines[i].Split(':');
                
                // The key field must equal the value, so 1 does not match 12. If no line matches,
                // the default array gives black (0,0,0).
                if (linesArray[0] == inputValue.ToString())
                {
                   
                     string remaining_line = linesArray[1];
                    string[] rgbs = remaining_line.Split(',');

                    for (int j = 0; j < 3; j++)
                    {
                        color[j] = int.Parse(rgbs[j]);
                    }
                    return color;
                }


            }
            return color;
        }

        /// <summary>
        /// Same as colorRenderer2 except used for when no legend is provided
        /// </summary>
        /// <param name="class_to_render"></param>
        /// <param name="legend_file"></param>
        /// <returns></returns>
        public static int[] colorRendererSoilNoLegend(string class_to_render, string legend_file)
        {
            int[] color = new int[3];
            string[] lines = System.IO.File.ReadAllLines(legend_file);
            int inputValue = int.Parse(class_to_render);
            for (int i = 0; i < lines.Length; i++)
            {
                // Values larger than the line count wrap into range. For example, with 12 lines,
                // 27 becomes 27-12-12 = 3. Zero and negative values are left unchanged, and an
                // empty file returns black.
                while (inputValue > lines.Length)
                {
                    inputValue = inputValue - lines.Length;
                }
                string[] linesArray = lines[i].Split(':');

                if (linesArray[0] == inputValue.ToString())
                {
                    string remaining_line = linesArray[1];
                    string[] rgbs = remaining_line.Split(',');

                    for (int j = 0; j < 3; j++)
                    {
                        color[j] = int.Parse(rgbs[j]);
                    }
                    return color;
                }


            }
            return color;
        }

        /// <summary>
        /// Alternate approach to retrieving soil/LC labels for output upon click of soil/LC
        /// descriptor/LookUp files.
        /// </summary>
        /// <param name="class_to_render"></param>
        /// <param name="legend_file"></param>
        /// <returns></returns>
        public static string labelRenderer2(string class_to_render, string legend_file)
        {
            string label_to_render= "";

            string[] lines = System.IO.File.ReadAllLines(legend_file);
            int inputValue = int.Parse(class_to_render);
            for (int i = 0; i < lines.Length; i++)
            {
                string[] line = lines[i].Split(new char[] { ':' });
                if (line[0] == inputValue.ToString())
                {
                    

                    // Returns "" when no key field equals the value.
                    label_to_render = line[2];
                    return label_to_render;
                }
            }
            return label_to_render;
        }

        

    }
}
