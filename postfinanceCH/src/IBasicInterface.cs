/*
 * Contract for a bank-file import plugin: one call parses a file, the other supplies its toolbar
 * button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace postfinanceCH
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
