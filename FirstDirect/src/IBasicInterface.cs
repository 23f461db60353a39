/*
 * Contract for a statement loader: LoadFile parses a file into tables, GetButton supplies its
 * toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace FirstDirect
{
    // Required interface
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
