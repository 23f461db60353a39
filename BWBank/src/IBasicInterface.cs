/*
 * Declares the two calls made through this type: loading a file from an argument dictionary and
 * building a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BWBank
{
    public interface IBasicInterface
    {
        #region "Functions"
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
        #endregion
    }
}
