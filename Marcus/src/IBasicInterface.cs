/*
 * Defines what an importer provides: a file load into caller-supplied structures, and a toolbar
 * button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Marcus
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
