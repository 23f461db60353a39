/*
 * Contract for importers: load a bank file into tables the caller supplies, and build a toolbar
 * button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace DanskDK
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
