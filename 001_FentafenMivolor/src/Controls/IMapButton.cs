/*
 * Abstract base for map tools: subclasses supply the pressed state, the cursor, map unregistration
 * and cancelling of an unfinished operation. They raise PressedChanged through OnPressedChanged.
 * ToolType can be set only by subclasses, and OnToolStateChanged is an empty hook they may
 * override.
 */
using System;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls {
    public abstract class IMapButton {
        #region Members
        #region Events
        public event EventHandler PressedChanged;
        #endregion Events
        #endregion Members

        #region Properties
        public ToolTypes ToolType{protected set; get;}
        #endregion Properties
        
        #region Methods
        protected void OnPressedChanged(EventArgs e) {
            if (PressedChanged != null)
                PressedChanged(this, e);
        }
        protected virtual void OnToolStateChanged(ToolStates state) {
        }
        #endregion Methods
        #region Abstract methods
        public abstract bool Pressed { get; set; }
        public abstract void UnregisterMap();
        public abstract Cursor MapCursor { get; }
        public abstract void InvalidateCurrentOperation();
        #endregion
    }
}
