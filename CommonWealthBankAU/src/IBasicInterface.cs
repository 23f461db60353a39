/*
 * Contract for an importer: load a statement file into tables and supply its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CommonWealthBankAU
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
