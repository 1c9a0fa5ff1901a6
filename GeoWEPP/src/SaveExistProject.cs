/*
 * Saves the current ArcMap document and then shuts ArcMap down; the save must come first so it
 * happens before shutdown.
 */
using ESRI.ArcGIS.Desktop.AddIns;

namespace GeoWEPP
{
    public class SaveExistProject : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public SaveExistProject()
        {
        }

        protected override void OnClick()
        {

            ArcMap.Application.SaveDocument(null);
            ArcMap.Application.Shutdown();

        }

        protected override void OnUpdate()
        {
        }
    }

}
