/*
 * Declares the dictionary-driven file loader and toolbar button members that CoventryBS
 * implements.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CoventryBS
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
