/*
 * Contract for reading a file and building a toolbar button, each driven by string-keyed argument
 * dictionaries.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace ING_BE
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
