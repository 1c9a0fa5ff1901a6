/*
 * Holds fixed add-in identity strings and command identifiers, plus the static ArcMap gateway that
 * the commands and WorkingDirectory use to reach the running application and its document. The
 * application reference is fetched lazily from AddInStartupObject's stored hooks and cached in a
 * static field, so it is available only after the startup object has been initialized. The other
 * gateway properties are casts of that single object or of its document.
 */
using System;
using ESRI.ArcGIS.Desktop.AddIns;
using System.Windows.Forms;

namespace GeoWEPP
{
    /// <summary>
    /// Read-only descriptive values for the add-in; each getter returns a constant.
    /// </summary>
    internal class ThisAddIn
    {
        #region AddIn information
        internal static String Name
        {
            get { return "GeoWEPP"; }
        }
        internal static String AddInID
        {
            get { return "{be36255c-29e1-4ed4-8004-f77c6a58ab13}"; }
        }
        internal static String Company
        {
            get { return "ELTANEX"; }
        }
        internal static String Version
        {
            get { return "1.0"; }
        }
        internal static String Description
        {
            get { return "User friendly soil erosion software with integration of TOPAZ & WEPP"; }
        }
        internal static String Author
        {
            get { return "JaneDoe_JohnRoe"; }
        }
        internal static String Date
        {
            get { return "7/10/2013"; }
        }
        #endregion

        #region Event handler references
        /// <summary>
        /// Command identifiers, one per button or tool. Several end, after the last underscore,
        /// with the name of a class in this namespace, such as AcceptWatershed or
        /// HillSlopeInfoTool.
        /// </summary>
        internal class IDs
        {
            internal static String CSABtn               
            {
                get { return "ELTANEX_GeoWEPP_CSABtn"; }
            }
            internal static String OutletPointTool
            {
                get { return "ELTANEX_GeoWEPP_OutletPointTool"; }
            }
            internal static String AcceptWatershed
            {
                get { return "ELTANEX_GeoWEPP_AcceptWatershed"; }
            }
            internal static String ChangeTValue
            {
                get { return "ELTANEX_GeoWEPP_ChangeTValue"; }
            }
            internal static String DisplayReportBtn
            {
                get { return "ELTANEX_GeoWEPP_DisplayReportBtn"; }
            }
            internal static String SaveProject
            {
                get { return "ELTANEX_GeoWEPP_SaveProject"; }
            }
            internal static String HillSlopeInfoTool
            {
                get { return "ELTANEX_GeoWEPP_HillSlopeInfoTool"; }
            }
            internal static String ChangeHillSlopeParaTool
            {
                get { return "ELTANEX_GeoWEPP_ChangeHillSlopeParaTool"; }
            }
            internal static String RerunWEPP
            {
                get { return "ELTANEX_GeoWEPP_RerunWEPP"; }
            }
            internal static String GotoWEPP
            {
                get { return "ELTANEX_GeoWEPP_GotoWEPP"; }
            }
            internal static String SaveExistProject
            {
                get { return "ELTANEX_GeoWEPP_SaveExistProject"; }
            }
            internal static String PRISMBtn
            {
                get { return "ELTANEX_GeoWEPP_PRISMBtn"; }
            }
            internal static String LoadHillslopeOnWEPP
            {
                get { return "ELTANEX_GeoWEPP_LoadHillslopeOnWEPP"; }
            }
        }
        #endregion

    }

    static class ArcMap
    {
        #region Private Members
        /// <summary>
        /// Cached application. It stays null until GetHook finds an IMxApplication among the hooks,
        /// and once set it is not cleared, even by AddInStartupObject.Shutdown.
        /// </summary>
        private static ESRI.ArcGIS.Framework.IApplication s_app = null;
        /// <summary>
        /// Holds the events object from the most recent read of Events.
        /// </summary>
        private static ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event s_docEvent;
        #endregion

        #region Static Properties
        // This property needs to be used by any add-in function that needs to get a reference to an
        // ESRI.ArcGIS.Framework.IApplication object.
        public static ESRI.ArcGIS.Framework.IApplication Application
        {
            get
            {
                // If not yet set, attempt to set the application member by calling the
                // GetHook<T>() method on the AddInStartupObject.
                if (s_app == null)
                    s_app = GeoWEPP.Internal.AddInStartupObject.GetHook<ESRI.ArcGIS.ArcMapUI.IMxApplication>() as ESRI.ArcGIS.Framework.IApplication;
                // Before the startup object has stored a hook, GetHook returns null, so this
                // returns null and the lookup is retried on the next access.
                return s_app;
            }
        }

        // Returns an ESRI.ArcGIS.ArcMapUI.IMxDocument object from the current Application
        public static ESRI.ArcGIS.ArcMapUI.IMxDocument Document
        {
            get
            {
                // Null when the application is not available; otherwise the application's document
                // seen as IMxDocument, or null if that cast fails.
                if (Application != null)
                    return Application.Document as ESRI.ArcGIS.ArcMapUI.IMxDocument;
                else
                    return null;
            }
        }

        public static ESRI.ArcGIS.ArcMapUI.IMxApplication ThisApplication
        {
            get
            {
                // The same object as Application seen as IMxApplication; null when Application is
                // null.
                return Application as ESRI.ArcGIS.ArcMapUI.IMxApplication;
            }
        }

        // Returns the ESRI.ArcGIS.Framework.IDockableWindowManager object from the current Application
        public static ESRI.ArcGIS.Framework.IDockableWindowManager DockableWindowManager
        {
            get
            {
                // The application object itself cast to the window manager interface, null if it
                // does not implement it.
                return Application as ESRI.ArcGIS.Framework.IDockableWindowManager;
            }
        }

        // returns the ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event from the current Document
        public static ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event Events
        {
            get
            {
                // Re-read from Document on each access and kept in s_docEvent, so the field holds
                // the latest document's events object, or null when there is no document.
                s_docEvent = (Document as ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event);
                return s_docEvent;
            }
        }
        #endregion

    }
}
