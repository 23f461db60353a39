/*
 * Declares the two-method plug-in contract: loading a file into caller-supplied tables, and
 * supplying a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;
namespace Zeller
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
