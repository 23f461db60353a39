/*
 * Contract the SelteLio importer implements: LoadFile reads a file from named arguments, and
 * GetButton builds its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace SelteLio
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
