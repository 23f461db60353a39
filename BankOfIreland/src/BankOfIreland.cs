/*
 * Reads a comma-separated bank statement into tables that the caller supplies, and reports the
 * date range back. The host passes all inputs in an args dictionary. LoadFile clears both tables
 * and keeps each row whose first field is a day/month/year date, deriving amount, type, memo,
 * optional payee and a per-day FITID. It counts exception messages instead of stopping. It then
 * adds one account row carrying the first balance seen, shows any errors, and returns a summary,
 * or null when no row loaded. GetButton builds the toolbar button for the host.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;

using Microsoft.VisualBasic.FileIO;
using System.Text;
using System.Globalization;

namespace BankOfIreland {

    /// <summary>
    /// Contract the host calls: load a statement from an args dictionary, and supply a toolbar
    /// button.
    /// </summary>
    public interface IBasicInterface {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }

    public class BankOfIreland: IBasicInterface {
        
        public BankOfIreland() { //constructor

        }
        
        /// <summary>
        /// Needs the keys table, filePath, currency, accounts, defAccount, progress and balances; a
        /// missing key throws before either table is cleared.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args) {
            DataTable transTable = (DataTable) args["table"];
            string filePath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["filePath"]);
            string currency = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["currency"]);
            DataTable accTable = (DataTable) args["accounts"];
            string defAccount = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>) args["balances"];

            // Counts rows seen per date, so rows sharing a day get increasing sequence numbers.
            Dictionary<DateTime, int> FITID = new Dictionary<DateTime, int> { };
            DataRow dRow = null;
            string[] rowContents = null;
            DateTime rowDate = DateTime.MinValue;

            var Errors = new Dictionary<string, int> { };
            // Amounts are parsed as en-GB: dot decimal, comma thousands separator.
            CultureInfo ci = new CultureInfo("en-GB");
            double balance = 0;
            bool gotBalance = false;

            transTable.Rows.Clear();
            accTable.Rows.Clear();

            using (TextFieldParser parser = new TextFieldParser(filePath, Encoding.GetEncoding("iso-8859-1"))) {

                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };

                while (!parser.EndOfData) {

                    rowContents = parser.ReadFields();

                    // Header, blank and non-date rows are skipped silently; only a first field
                    // matching dd/MM/yyyy or d/M/yyyy starts a transaction.
                    if (!string.IsNullOrEmpty(rowContents[0].Trim()) && (!rowContents[0].Trim().Equals("Date")) && (DateTime.TryParseExact(rowContents[0].Trim(), new string[] {"dd/MM/yyyy", "d/M/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, out rowDate))) {
                        try {
                            dRow = transTable.NewRow();
                            dRow["Date"] = rowDate;
                            // Column 2 is a debit and column 3 a credit: "12.50" in column 2 gives
                            // -12.50, while an empty column 2 takes column 3 as positive. A row
                            // with too few fields throws and is counted in Errors, not added.
                            dRow["Amount"] = (decimal.Parse(rowContents[string.IsNullOrEmpty(rowContents[2].Trim()) ? 3 : 2].Trim(), ci)) * (string.IsNullOrEmpty(rowContents[2].Trim()) ? 1 : -1);
                            // A zero amount is labelled DEBIT.
                            dRow["TRNTYPE"] = Microsoft.VisualBasic.CompilerServices.Conversions.ToDecimal(dRow["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                            dRow["Memo"] = rowContents[1].Trim();

                            try {
                                // && binds before ||, so a payee is taken when the memo's first
                                // word is five characters starting with two digits, or the memo
                                // starts with POS. "12JAN SHOP" gives payee "SHOP". A first word
                                // under two characters throws here; the row is still added without
                                // a payee.
                                if (Microsoft.VisualBasic.Information.IsNumeric(rowContents[1].Split(' ').First().Trim().Substring(0, 2)) && rowContents[1].Split(' ').First().Trim().Length == 5 || rowContents[1].Trim().StartsWith("POS")) {
                                    dRow["Payee"] = rowContents[1].Trim().Replace(rowContents[1].Trim().Split(' ').First(), string.Empty).Trim();
                                }
                            }
                            catch (Exception ex) {
                                if (Errors.ContainsKey(ex.Message))
                                    Errors[ex.Message] += 1;
                                else
                                    Errors.Add(ex.Message, 1);
                            }

                            dRow["Currency"] = currency;                            

                            // A row that fails after this step has still advanced the day's count.
                            if (FITID.ContainsKey(rowDate))
                                FITID[rowDate] += 1;
                            else
                                FITID.Add(rowDate, 1);

                            // "FITID", then the date as yyyyMMdd, then the three-digit per-day
                            // count, so a day's second row ends in 002; numbering follows file
                            // order.
                            dRow["FITID"] = "FITID" + Microsoft.VisualBasic.Strings.Format(rowDate, "yyyyMMdd") + FITID[rowDate].ToString("D3");
                            dRow["Account"] = defAccount;

                            // Only the first row with a non-empty column 4 sets the balance. A
                            // missing or unparsable column 4 drops the whole row.
                            if (!gotBalance && !string.IsNullOrEmpty(rowContents[4].Trim())) {
                                balance = Convert.ToDouble(decimal.Parse(rowContents[4].Trim(), ci));
                                gotBalance = true;
                            }

                            transTable.Rows.Add(dRow);

                        }
                        catch (Exception ex) {
                            if (Errors.ContainsKey(ex.Message))
                                Errors[ex.Message] += 1;
                            else
                                Errors.Add(ex.Message, 1);
                        }
                    }
                }
            }

            if (transTable.Rows.Count == 0) { 
                progress.Text = "ERROR: File does not contain any transactions."; 
                return null;
            }
            else {
                // Sorting changes only the default view, not the row order in the table.
                transTable.DefaultView.Sort = "Date, FITID ASC";

                DataRow dr = accTable.NewRow();
                // Values must follow the account table's column order; account number and name are
                // both defAccount.
                dr.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", currency, balance };
                accTable.Rows.Add(dr);

                progress.Text = "Ready ...";

                if (Errors.Count > 0) {
                    var sb = new StringBuilder();
                    // One line per distinct message, with how many rows raised it.
                    Array.ForEach(Errors.Keys.ToArray(), x => sb.Append(x + " (" + Errors[x] + ")\r\n"));
                    MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    sb.Length = 0;
                }

                // At least one row exists here, so First and Last always have a value.
                var orderedDates = transTable.Rows.Cast<object>().Where(x => !Microsoft.VisualBasic.Information.IsDBNull(((DataRow) x)["Date"])).Select(x => Microsoft.VisualBasic.CompilerServices.Conversions.ToDate(((DataRow) x)["Date"])).OrderBy((DateTime q) => q).ToList();

                // The balances dictionary is returned as passed in; this method does not change
                // it.
                return new Dictionary<string, object> { { "startDate", orderedDates.First() }, { "endDate", orderedDates.Last() }, { "acType", "SA" }, { "multiCurrency", false }, { "accountNumber", defAccount }, { "balances", balances } };
            }
        }

        public ToolStripButton GetButton(Dictionary<string, object> args) {

            // The Tag carries the host's version argument; a missing version key throws.
            ToolStripButton tsb = new ToolStripButton {
                Text = "Bank Of Ireland",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };

            return tsb;
        }
    }
}
