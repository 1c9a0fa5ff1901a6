/*
 * Binds the ArcGIS runtime, then shows and saves the ArcMap application that owns a document.
 */
using System.Windows.Forms;

using ESRI.ArcGIS;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;

namespace GEOWEPPInterface1
{
    internal class LaunchMap
    {
        public static void license()
        {
            RuntimeManager.Bind(ProductCode.Engine);
            RuntimeManager.Bind(ProductCode.Desktop);
            RuntimeManager.Bind(ProductCode.EngineOrDesktop);
        }

        //Shows ArcMap and saves the project document
        public static IApplication makeAppObject(string projName, IDocument doc)
        {
            var arcMap = doc.Parent;
            arcMap.Visible = true;
            // Saved as projName plus "_GeoWEPP_Project.mxd"; false means not a copy, so the
            // application switches to the saved file.
            arcMap.SaveAsDocument(projName + "_GeoWEPP_Project.mxd", false);
            return arcMap;
        }
    }
}
