/*
 * Contract for importers: LoadFile exchanges keyed argument dictionaries, and GetButton supplies
 * the toolbar button that fronts the importer.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace MWEF
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
