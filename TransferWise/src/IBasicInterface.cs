/*
 * Declares the contract a host uses to get a toolbar button and load a file.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace TransferWise
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
