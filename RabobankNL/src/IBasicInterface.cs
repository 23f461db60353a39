/*
 * Contract for importers: LoadFile takes and returns keyed argument dictionaries, and GetButton
 * supplies a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace RabobankNL
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
