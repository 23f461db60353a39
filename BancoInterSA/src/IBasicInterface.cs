/*
 * Contract for importers: LoadFile imports a statement through a dictionary, and GetButton builds
 * the toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BancoInterSA
{
    public interface IBasicInterface
    {
        Dictionary<string, System.Object> LoadFile(Dictionary<string, System.Object> args);

        ToolStripButton GetButton(Dictionary<string, System.Object> args);
    }
}
