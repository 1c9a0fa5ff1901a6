/*
 * Resolves folders for the add-in from the open map document: the document's own folder, plus two
 * program folders read from GeoWEPPDirInfo.txt stored beside it. Each property recomputes on every
 * access, so results follow a document that is saved elsewhere or reopened. Any failure shows a
 * message box and yields null instead of throwing.
 */
using System;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;
using System.IO;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesRaster;
using System.Linq;

namespace GeoWEPP.Modules
{
    public class WorkingDirectory
    {
        /// <summary>
        /// Fixed relative names for a raster folder, two layer files, the task program and a report
        /// folder; none of them carries a path.
        /// </summary>
        public static string RasterDataset_Foldername = "RasterDataset";
        public static string NetworkLayerName = "Network.tif";
        public static string SubcatchmentsLayerName = "Subcatchments.tif";
        public static string GWTaskManagerName = "GWTaskManager";
        public static string ReportFolder = "Reports";

        /// <summary>
        /// This function returns the directory of the ArcMap document that the AddIn paths are pointing to.
        /// </summary>
        public static string WorkingDir
        {
            get
            {
                string workingdirectory = null;
                try
                {
                    // get a reference to the application's document
                    IMapDocument m_ArcMapDocument = ArcMap.Document as IMapDocument;
                    IDocumentInfo2 docinfo = m_ArcMapDocument as IDocumentInfo2;
                    // The folder of the .mxd path, so C:\Proj\site.mxd gives C:\Proj. Any
                    // exception while reading the document is reported in a message and the
                    // property returns null.
                    workingdirectory = Path.GetDirectoryName(docinfo.Path);
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error in getting the directory of the ArcMap .mxd file: \n" + ex.Message, "ESRI AddIn Error");
                }
                return workingdirectory;
            }
        }


        /// <summary>
        /// This function returns the directory of the GeoWEPP program (read from GeoWEPPDirInfo.txt)
        /// </summary>
        public static string GeoWEPPDir
        {
            get
            {
                string GeoWEPP_Dir = null;
                try
                {
                    IMapDocument m_ArcMapDocument = ArcMap.Document as IMapDocument;
                    IDocumentInfo2 docinfo = m_ArcMapDocument as IDocumentInfo2;

                    string DirInfoFile = Path.Combine(Path.GetDirectoryName(docinfo.Path), "GeoWEPPDirInfo.txt");

                    string[] Info = System.IO.File.ReadAllLines(DirInfoFile);
                    // Only truly empty lines are dropped; a line of spaces still counts. With
                    // lines a, "", b, c, d the kept lines are a, b, c, d, and index 1 gives b.
                    // With fewer than two kept lines the index throws, which is reported and
                    // yields null.
                    Info = Info.Where(val => !string.IsNullOrEmpty(val)).ToArray();
                    GeoWEPP_Dir = Info[1];                                          // GeoWEPPDir path is stored on the second non-empty line
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error in getting WEPP directory: \n" + ex.Message, "ESRI AddIn Error");
                }

                return GeoWEPP_Dir;
            }
        }

        public static string WEPPDir
        {
            get
            {
                string WEPP_Dir = null;
                try
                {
                    IMapDocument m_ArcMapDocument = ArcMap.Document as IMapDocument;
                    IDocumentInfo2 docinfo = m_ArcMapDocument as IDocumentInfo2;

                    string DirInfoFile = Path.Combine(Path.GetDirectoryName(docinfo.Path), "GeoWEPPDirInfo.txt");

                    string[] Info = File.ReadAllLines(DirInfoFile);
                    Info = Info.Where(val => !string.IsNullOrEmpty(val)).ToArray();
                    // Same filter as GeoWEPPDir but index 3, so kept lines a, b, c, d give d.
                    // Fewer than four kept lines throws, which is reported and yields null.
                    WEPP_Dir = Info[3];                                     // WEPPDir path is stored on the fourth non-empty line
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error in getting WEPP directory: \n" + ex.Message, "ESRI AddIn Error");
                }

                return WEPP_Dir;
            }
        }
    }
}
