/*
 * Plugin contract: parse a file into caller-supplied tables, and supply the toolbar button that
 * selects it.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace ING_DE
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
