/*
 * Contract for importers: load a file from an argument dictionary and build a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CitiCostco
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
