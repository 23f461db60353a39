/*
 * Importer contract: LoadFile exchanges keyed argument dictionaries, and GetButton builds the
 * toolbar button that represents it.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace MayBank
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
