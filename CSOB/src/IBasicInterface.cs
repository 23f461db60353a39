/*
 * Contract for an importer: LoadFile reads a file into caller tables from an argument dictionary,
 * and GetButton supplies its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CSOB
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
