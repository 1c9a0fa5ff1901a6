/*
 * Holds one fixed block of text: three numbered known problems with work-arounds, followed by
 * notes on the defaults used when soil or land cover inputs are missing and on elevation values.
 */
namespace GEOWEPPInterface1
{
    /// <summary>
    /// Has no methods; its only member is the static text, reached as KnownBugs.KnownBugsString
    /// without an instance.
    /// </summary>
    class  KnownBugs
    {
        /// <summary>
        /// Built once by concatenation before the class is first used, with line breaks from the
        /// embedded \n escapes. The field is static but not readonly, so any code can replace the
        /// text. The note on missing soil or land cover files matches DefaultDescriptionFile, which
        /// writes a grid of 1s from the DEM and a description line for each distinct value.
        /// </summary>
        public static string KnownBugsString = "There are several known bugs currently being addressed by the\nGeoWEPP development team.  Below is a list of known bugs:\n" +
                                                "1.  Occassionally ArcMap error occurs when GeoWEPP tries to delete a layer.  When this occurs, save and exit project and than re-open.\n" + 
                                                "\n2.  Prism may report an error the first time you attempt to use it during a project.\nRe-running prism often fixes the problem." +
                                                "\n\n3.  Large DEM files (over 200,000 cells) may fail to process.  If GeoWEPP freezes\nwhile running DEDNM.exe, try resampling your input raster." + 
                                                "\n\nOther notes:\n\n" +
                                                "If a user does not upload a soil or landcover ASCII file, a uniform one will be generated.\n" +
                                                "\nIf a user only upload a soil or landcover ASCII file, a description file will be created with an entry for each unique value." +
                                                "\n All land cover and soil values will be set to a default value, if user does not offer database file." +
                                                "\nUsers may change these when modeling a subcatchment area." +
                                                "\n\nIf users are familar with how to create a description and database file for GeoWEPP" +
                                                "for ArcGIS 9.x and wish to use these, they may create them by refering to ArcGIS 9.x" +
                                                " manuals." +
                                                "\n\nPlease use the \"Load Previous Saved Project\" to open your .mxd file if you move your whole" +
                                                "GeoWEPP folder to a different place to make sure some directory files inside are correct\n\nPlease do not" +
                                                " use scientific notation to repesent pixels' elevation, all value in scientific notation" +
                                                "will be treated as NoData Value";
        
    }
}
