/*
 * Declares the two members each importer supplies: file loading and its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Clydesdale
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
