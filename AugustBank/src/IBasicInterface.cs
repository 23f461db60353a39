/*
 * Declares the two calls a loader class provides: parsing a file into caller-supplied tables and
 * building its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;




#region "Start of Extension Code."

namespace AugustBank
{
    #region "Interface."

    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }

    #endregion // End of Interface.
}

#endregion // End of Extension Code.
