/*
 * Defines an empty Windows Forms panel with a guarded construct-and-dispose pattern. If
 * InitializeComponent throws, the half-built panel is disposed at once, and Dispose(true) releases
 * the components container before the base panel.
 */
using System.Runtime.ExceptionServices;
using System.Windows.Forms;

namespace ETOOption
{
    public class BuilderPanel : Panel
    {
        private System.ComponentModel.Container components;

        /// <summary>
        /// Constructor
        /// </summary>
        public BuilderPanel()
        {
            // The flag lets the finally block tell a throw from a normal return without catching
            // anything, so the exception still reaches the caller after cleanup.
            bool constructed = false;
            try
            {
                this.InitializeComponent();
                constructed = true;
            }
            finally
            {
                if (!constructed)
                {
                    base.Dispose(true);
                }
            }
        }


        private void DisposeComponents()
        {
            if (this.components != null)
            {
                this.components.Dispose();
            }
        }

        
        private void InitializeComponent()
        {
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The try/finally makes base disposal run even when disposing the components
                // container throws.
                try
                {
                    this.DisposeComponents();
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                base.Dispose(false);
            }
        }
    }
}
