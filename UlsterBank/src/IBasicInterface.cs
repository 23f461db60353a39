/*
 * Declares the contract an importer exposes: loading a file from named arguments and supplying its
 * toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace UlsterBank
{
    public interface IBasicInterface
    {
        // Load File
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        // Get Button
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
