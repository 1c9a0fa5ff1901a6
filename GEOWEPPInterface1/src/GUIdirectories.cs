namespace GEOWEPPInterface1
{
    /// <summary>
    /// The GeoWEPP folder (the current directory when the launcher starts, as DirectoryWriter
    /// records it) and the folders below it.
    /// </summary>
    class GUIdirectories
    {
        public static string geowepp_path = DirectoryWriter.path_text;

        // Ends with a separator: project names are joined to it directly.
        public static string projects_path = geowepp_path + "\\Projects\\";

        public static string requireFiles = geowepp_path + "\\RequiredFiles";
    }
}
