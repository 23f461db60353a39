/*
 * Declares the two calls a host uses to load a file and get the importer's toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace Discover
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
       
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
