/*
 * Importer contract: parse a file from named arguments and supply a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace SallieMae
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
