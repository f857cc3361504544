using System;
using System.Windows.Forms;

namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Base of every component that the step panel (SDC) hosts: the panel creates it from its
    /// configuration, calls Init once, then Draw whenever its step is shown, and places TheControl
    /// in the step's layout.
    /// </summary>
    public abstract class SDCComponent
    {
        /// <summary>
        /// Raised with the errors the component catches, so the host can show them.
        /// </summary>
        public event SDCErrorCollectedEventHandler ErrorCollected;

        /// <summary>
        /// Id of the component: the id of its item in the module XML.
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Id of the step that holds the component.
        /// </summary>
        public int StepId { get; set; }

        /// <summary>
        /// The control shown in the step's layout.
        /// </summary>
        public abstract UserControl TheControl { get; }

        /// <summary>
        /// Reads the component's configuration and creates its control.
        /// </summary>
        public abstract void Init();

        /// <summary>
        /// Fills the control.
        /// </summary>
        public abstract void Draw();

        /// <summary>
        /// Repaints the control without filling it again.
        /// </summary>
        public virtual void Redraw()
        {
            if (TheControl != null)
                TheControl.Invalidate(true);
        }

        /// <summary>
        /// Called before the project is saved.
        /// </summary>
        public virtual void ProjectSaving()
        {
        }

        public virtual void Dispose()
        {
        }

        protected void RaiseErrorCollectedEvent(object sender, Exception ex)
        {
            if (ErrorCollected != null)
                ErrorCollected(sender, ex);
        }
    }
}
