/*
 * Two members, each taking an args dictionary: LoadFile returns a dictionary, GetButton a
 * ToolStripButton.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace AmazonCSV
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
