// Stand-in for the ArcGIS Desktop add-in framework: the base classes of an add-in's buttons, tools
// and startup object, which the ArcMap stand-in host (Host.cs) drives.
using System;

namespace ESRI.ArcGIS.Desktop.AddIns
{
    [AttributeUsage(AttributeTargets.Class)]
    public class StartupObjectAttribute : Attribute { }

    public abstract class AddInEntryPoint
    {
        protected virtual bool Initialize(object hook) { return true; }
        protected virtual void Shutdown() { }
        internal bool Connect(object hook) { return Initialize(hook); }
        internal void Disconnect() { Shutdown(); }
    }

    public abstract class Button
    {
        protected bool Enabled { get; set; } = true;
        protected virtual void OnClick() { }
        protected virtual void OnUpdate() { }

        /// <summary>As ArcMap runs a click: OnUpdate, then OnClick when enabled.</summary>
        internal void Click()
        {
            OnUpdate();
            if (Enabled) OnClick();
        }
    }

    public abstract class Tool
    {
        public class MouseEventArgs
        {
            internal MouseEventArgs(int x, int y) { X = x; Y = y; }
            public int X { get; }
            public int Y { get; }
        }

        protected virtual void OnMouseDown(MouseEventArgs arg) { }
        protected virtual void OnUpdate() { }

        internal void MouseDown(int x, int y)
        {
            OnUpdate();
            OnMouseDown(new MouseEventArgs(x, y));
        }
    }
}
