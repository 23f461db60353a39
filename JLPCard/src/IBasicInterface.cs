using System.Collections.Generic;
using System.Windows.Forms;

namespace JLPCard
{
    /// <summary>
    /// Contract the host uses to load this plugin.
    /// </summary>
    public interface IBasicInterface
    {
        // It must have a LoadFile method.
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        /// <summary>
        /// Supplies the button the host shows for this plugin.
        /// </summary>
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
