using System.Collections.Generic;
using System.Windows.Forms;

namespace BBandT;

public interface IBasicInterface
{
    /// <returns>Dictionary. Should return {startDate, endDate, acType, multiCurrency}</returns>
    Dictionary<string, object> LoadFile(Dictionary<string, object> args);
    /// <returns>Button to be added to the toolbar.</returns>
    ToolStripButton GetButton(Dictionary<string, object> args);
}
