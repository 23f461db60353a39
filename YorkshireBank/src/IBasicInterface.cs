/*
 * Declares the two members every importer exposes: loading a bank file from a keyed argument
 * dictionary, and building its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace YorkshireBank
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
