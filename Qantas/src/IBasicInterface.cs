/*
 * Contract for a loader: fill data from argument dictionaries and supply its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Qantas
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
