/*
 * Contract for an importer: load a file from named arguments and supply its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace MetroUK
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
