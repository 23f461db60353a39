/*
 * Defines the two members an importer exposes: loading a file and supplying its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace USAAUS;

public interface IBasicInterface
{
    Dictionary<string, object> LoadFile(Dictionary<string, object> args);

    ToolStripButton GetButton(Dictionary<string, object> args);
}
