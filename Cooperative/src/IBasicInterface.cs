/*
 * Declares the contract Cooperative implements: load a statement file into caller tables and
 * return a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Cooperative
{
    public interface IBasicInterface
    {
        System.Collections.Generic.Dictionary<string, object> LoadFile(System.Collections.Generic.Dictionary<string, object> args);
        ToolStripButton GetButton(System.Collections.Generic.Dictionary<string, object> args);
    }
}
