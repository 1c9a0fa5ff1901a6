using System;
using System.IO;
using System.Linq;

namespace GWMeat
{
    class GWMeat
    {
        /// <summary>
        /// Writes tmpdem1.dat in folder (which ends with a backslash) from its dem.asc: the name,
        /// then "icol ,nrow , -9999 ,  9999 , 0 , 0", then the elevation rows from north to south,
        /// values separated by commas.
        /// </summary>
        public void CreateTMPDEM1DAT(string folder)
        {
            string[] dem = File.ReadAllLines(folder + "dem.asc");
            string icol = dem[0].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)[1];
            string nrow = dem[1].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)[1];
            var lines = new[] { "dem", icol + " ," + nrow + " , -9999 ,  9999 , 0 , 0" }.Concat(
                dem.Skip(6).Where(l => l.Trim() != "").Select(l => string.Join(", ", l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))));
            File.WriteAllLines(folder + "tmpdem1.dat", lines);
        }
    }
}
