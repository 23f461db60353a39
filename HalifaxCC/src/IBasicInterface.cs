/*
 * Contract each statement importer implements: load a file and supply its toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace HalifaxCC
{
  public interface IBasicInterface
  {
    Dictionary<string, object> LoadFile(Dictionary<string, object> args);

    ToolStripButton GetButton(Dictionary<string, object> args);
  }
}
