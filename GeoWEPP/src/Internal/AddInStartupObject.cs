using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using ESRI.ArcGIS.Desktop.AddIns;

namespace GeoWEPP.Internal
{
    /// <summary>
    /// An object of this type must be instantiated as the first step of any add-in.
    /// This object is used to "connect" the add-in to the ArcMap application and
    /// corresponding add-in manager, as well as provide application events to the
    /// add-in's other objects and ability to manage add-in state.
    ///
    /// Note the following:
    /// 
    /// 1) This object is instantiated at the time an add-in is loaded and is not destroyed
    /// until the add-in is unloaded.
    /// 
    /// 2) To handle application, document, or add-in events, override the corresponding
    /// methods defined in the base class. E.g. OnStartup, OnShutDown, OnDocumentOpened, etc.
    /// 
    ///  3) To change the state of the add-in use the SetState() method passing in the new state.
    /// </summary>
    [StartupObjectAttribute()]
    [System.Diagnostics.DebuggerNonUserCode()]
    public sealed class AddInStartupObject : AddInEntryPoint
    {
        // Class compiled in ESRI.ArcGIS.Desktop.AddIns.dll
        private static AddInStartupObject _sAddInHostManager;

        // MULTIPLE HOOK CODE - start
        // Stores a reference to each addin host that has connected to the AddIn.
        private List<object> m_addinHooks = null;
        // MULTIPLE HOOK CODE - end

        /// <summary>
        /// Contains the controls declared in the config.xml, this object is required in
        /// order to fire events.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public AddInStartupObject()
        {
        }

        /// <summary>
        /// This method must return true or false to indicate whether the connection to this
        /// add-in has been successfully handled.
        /// </summary>
        /// <param name="hook">This double type represents either an IApplication or ICommandBarManager
        /// depending on whether the host is respectively Desktop or Engine type.
        /// Application type is determined by the addin config.xml parameter, hostProduct="Desktop" | "Engine" | "Server". 
        /// By default it is set to hostProduct="Desktop"</param>
        /// <returns></returns>
        [System.Diagnostics.DebuggerNonUserCode()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override bool Initialize(Object hook)
        {
            // Only the first connection returns true; later hosts are added to the first
            // instance's hook list and return false.
            bool bInitialized = false;

            // The static field makes the first instance the single host manager for the process.
            if (_sAddInHostManager == null)
            {
                _sAddInHostManager = this;

                // MULTIPLE HOOK CODE - start
                m_addinHooks = new List<object>();
                m_addinHooks.Add(hook);
                // MULTIPLE HOOK CODE - end

                bInitialized = true;
            }

            // MULTIPLE HOOK CODE - start
            else
                // redirect all other connections to the first instance of the addin.
                if (!_sAddInHostManager.m_addinHooks.Contains(hook))
                _sAddInHostManager.m_addinHooks.Add(hook);
            // MULTIPLE HOOK CODE - end

            return bInitialized; // Return value indicating whether initialization was successful or not.
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Shutdown()
        {
            // After shutdown, GetHook returns null until Initialize runs again.
            _sAddInHostManager = null;

            // MULTIPLE HOOK CODE - start
            m_addinHooks = null;
            // MULTIPLE HOOK CODE - end
        }

        #region Utility methods
        [System.Diagnostics.DebuggerNonUserCode()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        internal static T GetHook<T>() where T : class
        {
            // The first hook that can be cast to T is returned; if there is none, or before
            // initialisation, the result is null.
            if (_sAddInHostManager != null)
            {
                // MULTIPLE HOOK CODE - start
                foreach (object o in _sAddInHostManager.m_addinHooks)
                {
                    if (o is T)
                        return o as T;
                }
                // MULTIPLE HOOK CODE - end
            }

            return default(T);
        }

        /// <summary>
        /// A convenient reference while working with this class.
        /// </summary>
        /// <returns></returns>
        public static AddInStartupObject GetThis()
        {
            return _sAddInHostManager;
        }

        #endregion
    }
}
