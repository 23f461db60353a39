/*
 * Contract that each file-format loader meets: load a file into caller tables, and supply a
 * toolbar button.
 */
using System.Collections.Generic;

namespace MINEVEL
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        System.Windows.Forms.ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
