using System.Collections.Generic;
using System.Windows.Forms;

namespace CoopUK
{
    /// <summary>
    /// Public interface.
    /// </summary>
    public interface IBasicInterface
    {
        /// <summary>
        /// Load file into datatable.
        /// </summary>
        /// <param name="args">Includes:
        ///
        /// table:       datatable,
        /// filePath:    string,
        /// currency:    string,
        /// accounts:    datatable,
        /// payeeTable:  datatable,
        /// defAccount:  string,
        /// progress:    ToolStripStatusLabel
        ///
        /// </param>
        /// <returns>Dictionary with:
        ///
        /// startDate:     Date,
        /// endDate:       Date,
        /// acType:        string,
        /// multiCurrency: bool,
        /// accountNumber: string
        /// </returns>
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);

        /// <summary>
        /// Provides the toolbar button the host shows for this importer. It reads "version" from
        /// args.
        /// </summary>
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
