using System.Collections.Generic;
using System.Windows.Forms;

namespace BankOfAmerica
{
    /// <summary>
    /// Plugin Interface.
    /// </summary>
    public interface IBasicInterface
    {
        /// <summary>
        /// Loads a file and returns a Dictionary of values.
        /// </summary>
        /// <param name="args">Collection of Lists passed to the plugin. EXpected Values are: table, filePath, dateFormat, accounts, currency, sorting, balances, defAccount, progress</param>
        /// <returns>a Dictionary of values. Retunred Values are: startDate, endDate, acType, multiCurrency, accountNumber, balances</returns>
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        /// <summary>
        /// Creates and returned a ToolStripButton (Button) to be placed on the toolstrip. During creation set the following parameters...
        /// Text / DisplayStyle / ForeColor / Size / AutoSize and AutoToolTip.
        /// </summary>
        /// <param name="args">Values passed to the plugin. Expected Values are: version</param>
        /// <returns>Configured Toolstrip Button (ToolStripButton type).</returns>
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
