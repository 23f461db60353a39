/*
 * Contract for an importer: it gives its toolbar button and loads a file from argument
 * dictionaries.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BanquePostalle;

public interface IBasicInterface
{
    Dictionary<string, object> LoadFile(Dictionary<string, object> args);

    ToolStripButton GetButton(Dictionary<string, object> args);
}
