/*
 * Holds per-view selection state that callers can clear through one shared Reset call. The
 * property-grid variant keeps no state, so its Reset does nothing. The grid variant tracks the
 * selected tab, the selected rows and the focused cell, and its constructor starts in the same
 * empty state that Reset produces.
 */
using System.Collections.Generic;
using CalraVia.GalviVex.Managers;

namespace CalraVia.GalviVex.Model
{
    abstract class StatusInformations
    {
        internal abstract void Reset();
    }

    class PGStatusInformation : StatusInformations
    {
        internal PGStatusInformation()
        {
            this.Reset();
        }

        #region StatusInformations Members

        internal override void Reset()
        {            
        }

        #endregion
    }

    class GridStatusInformation : StatusInformations
    {
        internal PMTabPage SelectedTab{ get; set;}
        internal List<GridEntity> SelectedItems {get; set; }
        internal GridCellEntity FocusedEntity { get; set; }
       
        internal GridStatusInformation()
        {
            this.SelectedItems = new List<GridEntity>();
            this.SelectedTab = null;
            this.FocusedEntity = null;
        }
       
        #region StatusInformations Members

        internal override void Reset()
        {
            this.SelectedTab = null;
            // Clear empties the existing list instead of replacing it, so code still holding this
            // SelectedItems reference sees it emptied too.
            this.SelectedItems.Clear();
            this.FocusedEntity = null;
        }

        #endregion        
    }   
}
