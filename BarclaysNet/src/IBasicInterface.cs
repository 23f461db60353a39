/*
 * Declares the contract a host uses to load a statement file and get its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BarclaysNet
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
