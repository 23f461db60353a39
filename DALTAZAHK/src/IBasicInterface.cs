/*
 * Contract for file loaders: provide a toolbar button and parse a statement file.
 */
using  System.Collections.Generic;
using System.Windows.Forms;

namespace DALTAZA_HK
{
   public interface IBasicInterface  
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
