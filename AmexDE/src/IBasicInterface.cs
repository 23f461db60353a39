/*
 * Contract for importers: load a file and supply a toolbar button via argument dictionaries.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace AmexDE
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
