/*
 * Imports a comma-separated card statement into caller-supplied tables. The host passes tables, a
 * status label and a balances dictionary through a string-keyed args dictionary. LoadFile clears
 * both tables and reads the file row by row, keeping only rows whose first field parses as a date.
 * Each kept row becomes a transaction with a per-day ID, a signed amount and a payee/memo split.
 * The amounts are then totalled into a single account row and a balance keyed by currency. Row
 * failures are tallied by message and shown together in one dialog at the end.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using static Microsoft.VisualBasic.CompilerServices.Conversions;
using static Microsoft.VisualBasic.Strings;

namespace MBNA_CSV
{
    public class MBNA_CSV : IBasicInterface
    {

        /// <summary>
        /// Tries the current culture, then the UI culture, then every installed culture, and takes
        /// the first that parses. The result is rounded to two decimals through FormatNumber
        /// without grouping, so "12.3456" gives "12.35" and then 12.35. If nothing parses, the
        /// failed TryParse has left nDouble at 0, so 0 is returned.
        /// </summary>
        private double parseValues(string value)

        {
            double functionReturnValue;
            double nDouble = 0.0;
            if (double.TryParse(value, NumberStyles.Any, CultureInfo.CurrentCulture, out nDouble))
                functionReturnValue = ToDouble(FormatNumber(nDouble, 2, TriState.False, TriState.False, TriState.True));
            else if (double.TryParse(value, NumberStyles.Any, CultureInfo.CurrentUICulture, out nDouble))
                functionReturnValue = ToDouble(FormatNumber(nDouble, 2, TriState.False, TriState.False, TriState.True));
            else
            {
                var cultures = CultureInfo.GetCultures(CultureTypes.AllCultures);
                foreach (var objCulture in cultures)
                {
                    if (double.TryParse(value, NumberStyles.Any, objCulture, out nDouble))
                        return ToDouble(FormatNumber(nDouble, 2, TriState.False, TriState.False, TriState.True));
                }

                functionReturnValue = nDouble;
            }

            return functionReturnValue;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // The Tag carries the host-supplied "version" argument on the button.
            return new ToolStripButton
            {
                Text = "MBNA CSV",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> LoadFileRet = default;
            var data = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            var accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];
            // Counts the rows seen so far on each date, which numbers the FITIDs within a day.
            var transactions = new Dictionary<DateTime, int>();
            DataRow dataRow = null;
            string[] sourceValues = null;
            DateTime dtDate = DateTime.MinValue;
            // Maps each exception message to how often it occurred, so repeated failures are
            // reported once.
            var inputCount = new Dictionary<string, int>();
            var datesList = new List<DateTime>();
            string[] array = null;
            string acType = "Credit Card";
            // Both tables are emptied first, so a load replaces rather than appends.
            accounts.Rows.Clear();
            data.Rows.Clear();
            // The file is decoded as Windows-1252.
            using (TextFieldParser parser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };
                while (!parser.EndOfData)
                {
                    sourceValues = parser.ReadFields();
                    // Header lines and other rows whose first field is not an M/d/yyyy-style date
                    // are skipped silently.
                    if ((DateTime.TryParseExact(sourceValues[0], new string[] { "M/d/yyyy", "M/dd/yyyy", "MM/dd/yyyy", "MM/d/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out dtDate)))
                    {
                        if (!datesList.Contains(dtDate))
                            datesList.Add(dtDate);
                        try
                        {
                            dataRow = data.NewRow();
                            dataRow["Date"] = dtDate;
                            if (transactions.ContainsKey(dtDate))
                                transactions[dtDate] += 1;
                            else
                                transactions.Add(dtDate, 1);
                            // The third row on a date gets the suffix "003" after "FITID" and the
                            // yyyyMMdd date. This keeps IDs unique per date for up to 999 rows.
                            dataRow["FITID"] = "FITID" + Format(dtDate, "yyyyMMdd") + transactions[dtDate].ToString("D3");
                            dataRow["Currency"] = currency;
                            // Field 3 is the amount and field 1 the description. A row with too
                            // few fields throws here and is counted in the catch block instead of
                            // stopping the load.
                            dataRow["Amount"] = parseValues(sourceValues[3].Trim());
                            // Only positive amounts are CREDIT, so zero is recorded as DEBIT.
                            dataRow["TRNTYPE"] = (ToDouble(dataRow["Amount"]) > 0 ? "CREDIT" : "DEBIT");
                            // The payee is the description minus its last two words, unless a word
                            // contains "*". With fewer than three words, the whole description is
                            // the payee. For example, "SHOP NAME CITY GB" gives the payee "SHOP
                            // NAME".
                            array = sourceValues[1].Trim().Split(' ');
                            if (sourceValues[1].Contains("*"))
                                dataRow["Payee"] = string.Join(" ", (from x in array where x.Contains("*") || !(new[] { (array.Count() - 1), (array.Count() - 2) } ).Contains(Array.IndexOf(array, x)) select x).ToList());
                            else if (array.Count() < 3)
                                dataRow["Payee"] = sourceValues[1].Trim();
                            else
                                dataRow["Payee"] = string.Join(" ", (from x in array where !(new[] { (array.Count() - 1), (array.Count() - 2) } ).Contains(Array.IndexOf(array, x)) select x).ToList());
                            // The memo is whatever remains after removing the payee text. In the
                            // example above this is " CITY GB", including the leading space.
                            dataRow["Memo"] = sourceValues[1].Trim().Replace(Conversions.ToString(dataRow["Payee"]), string.Empty);
                            data.Rows.Add(dataRow);
                        }
                        catch (Exception ex)
                        {
                            if (inputCount.ContainsKey(ex.Message))
                                inputCount[ex.Message] += 1;
                            else
                                inputCount.Add(ex.Message, 1);
                        }
                    }
                }
            }

            if (data.Rows.Count == 0)
                progress.Text = "ERROR: File does not contain any transactions.";
            else
            {
                // Only the default view is sorted; the order of data.Rows stays as read.
                data.DefaultView.Sort = "Date, FITID ASC";
                var objAccountRow = accounts.NewRow();
                // The balance is the sum of every imported amount and is stored under the currency
                // key.
                balances.Add(currency, data.Rows.Cast<object>().Select(x => (DataRow)x).Sum(x => ToDouble(x["Amount"])));
                // The values are assigned by position, so they must match the accounts table's
                // column order.
                objAccountRow.ItemArray = new object[] { defAccount, defAccount, acType, currency, balances[currency] };
                accounts.Rows.Add(objAccountRow);
                progress.Text = "Ready ...";
                if (inputCount.Count > 0)
                {
                    var sb = new StringBuilder();
                    Array.ForEach(inputCount.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(inputCount[x]) + ")\r\n"));
                    MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    sb.Length = 0;
                }

                // The start and end dates are the first and last distinct dates in file order, not
                // the minimum and maximum.
                LoadFileRet = new Dictionary<string, object> { { "startDate", datesList.First() }, { "endDate", datesList.Last() }, { "acType", "SA" }, { "multiCurrency", false }, { "accountNumber", defAccount }, { "balances", balances } };
            }

            // The result stays null when no transaction rows were imported.
            return LoadFileRet;
        }
    }

    /// <summary>
    /// The contract the host calls: GetButton supplies the toolbar entry, and LoadFile performs the
    /// import.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
