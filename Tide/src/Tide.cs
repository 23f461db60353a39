/*
 * Reads a bank's CSV export into a caller-supplied transaction table and adds one account row with
 * a running balance, behind a plug-in interface that also supplies a toolbar button. The host
 * passes everything through string-keyed dictionaries, and LoadFile changes the given tables,
 * status label and balances map in place. It checks the header, converts each dated line into a
 * row, counts failures by message, then totals the amounts into the balance and returns the date
 * range and account details, or null when no row was loaded.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Data;
using System.Windows.Forms;

namespace Tide
{
    public class Tide : IBasicInterface
    {
        public Tide() { }
        public ToolStripButton GetButton(Dictionary<String, Object> args)
        {
            ToolStripButton button = new ToolStripButton();
            button.Text = "Tide (UK)";
            button.DisplayStyle = ToolStripItemDisplayStyle.Text;
            // The host's version string is kept on the button; a missing "version" key makes the
            // dictionary indexer throw.
            button.Tag = Conversions.ToString(args["version"]);
            button.Size = new Size(140, 35);
            button.AutoSize = false;
            button.ForeColor = Color.Transparent;
            button.AutoToolTip = false;
            return button;
        }
        /// <summary>
        /// Needs the keys table, filePath, currency, accounts, defAccount, progress and balances;
        /// balances must not already hold the currency key, or the Add below throws.
        /// </summary>
        public Dictionary<String, Object> LoadFile(Dictionary<String, Object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            DataRow row = null;
            string[] values = null;
            DateTime tempDate = DateTime.MinValue;
            var errorDict = new Dictionary<string, int>();
            var transDates = new List<DateTime>();
            string accountType = "Current / Checking";
            // Accounts are cleared before the file is opened, so any failure later leaves this
            // table empty.
            accounts.Rows.Clear();
            string[] tideFields = { "Date", "Transaction ID", "Transaction description", "Reference", "From", "To", "Paid in", "Paid out", "Category name", "Transaction type", "Status", "Initiated by" };
            // The parser is created outside the try below, so an unopenable path throws straight
            // to the caller.
            using (var parser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
            {

                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };
                try
                {
                    values = parser.ReadFields();
                    // All twelve names must appear in the first line, in any order and with extra
                    // columns allowed, yet the fields are read later by fixed position 0 to 7.
                    if (values.Intersect(tideFields).Count() == tideFields.Count())
                    {
                        // The table is cleared only once the header is accepted.
                        table.Rows.Clear();
                        while (!parser.EndOfData)
                        {
                            try
                            {
                                values = parser.ReadFields();
                            }
                            catch (MalformedLineException ex3)
                            {
                                // A malformed line is counted under its message and skipped, and
                                // reading goes on.
                                if (errorDict.ContainsKey(ex3.Message))
                                {
                                    errorDict[ex3.Message] += 1;
                                }
                                else
                                {
                                    errorDict.Add(ex3.Message, 1);
                                }
                                continue;
                            }
                            // Lines whose first field is not in exactly this format are skipped
                            // without being counted as errors.
                            if (DateTime.TryParseExact(values[0], "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out tempDate))
                            {
                                // Keeps distinct timestamps in file order, so First and Last at
                                // the end are the first and last lines read, not the earliest and
                                // latest.
                                if (!(transDates.Contains(tempDate)))
                                {
                                    transDates.Add(tempDate);
                                }
                                try
                                {
                                    row = table.NewRow();
                                    row["Date"] = tempDate;
                                    row["valueDate"] = tempDate;
                                    row["FITID"] = values[1].Trim();
                                    row["Memo"] = values[2].Trim();
                                    row["Payee"] = values[3].Trim();
                                    // Uses Paid in when non-empty, otherwise negated Paid out:
                                    // Paid in "" and Paid out "12.50" gives -12.5. A short line or
                                    // a failed conversion throws and lands in the catch below.
                                    row["Amount"] = string.IsNullOrEmpty(values[6].Trim()) ? -Conversions.ToDouble(values[7].Trim()) : Conversions.ToDouble(values[6].Trim());
                                    // A zero amount counts as CREDIT.
                                    row["TRNTYPE"] = (Conversions.ToDouble(row["Amount"]) < 0) ? "DEBIT" : "CREDIT";
                                    table.Rows.Add(row);
                                }
                                catch (Exception ex1)
                                {
                                    // The row is added only after every column is set, so a
                                    // failing line adds nothing.
                                    if (errorDict.ContainsKey(ex1.Message))
                                    {
                                        errorDict[ex1.Message] += 1;
                                    }
                                    else
                                    {
                                        errorDict.Add(ex1.Message, 1);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        progress.Text = "ERROR: File does not contain the expected columns.";
                    }
                }
                catch (Exception ex2)
                {
                    // Reached on a failure outside the per-line handling, such as reading the
                    // header; reading stops there.
                    if (errorDict.ContainsKey(ex2.Message))
                    {
                        errorDict[ex2.Message] += 1;
                    }
                    else
                    {
                        errorDict.Add(ex2.Message, 1);
                    }
                }
            }
            // On this path no error box is shown and balances is left unchanged.
            if (table.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            // Only the default view is sorted; Rows keeps file order.
            table.DefaultView.Sort = "Date, FITID ASC";
            DataRow newRow = accounts.NewRow();
            // The balance is the sum of every Amount, for example 100 and -12.5 give 87.5.
            balances.Add(currency, ((from x in table.Rows.Cast<DataRow>() select Conversions.ToDouble(x["Amount"])).Sum()));
            // Assumes the accounts columns run: account id, account id again, type, currency,
            // balance.
            newRow.ItemArray = new object[] { defAccount, defAccount, accountType, currency, balances[currency] };
            accounts.Rows.Add(newRow);
            progress.Text = "Ready ...";

            // Report errors
            if (errorDict.Count > 0)
            {
                StringBuilder sb = new StringBuilder() { };
                // One line per distinct message with its count, such as "message (3)".
                Array.ForEach(errorDict.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(errorDict[x]) + ")\r\n"));
                MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                sb.Length = 0;
            }

            return new Dictionary<string, object>() {
                { "startDate", transDates.First() },
                { "endDate", transDates.Last() },
                { "acType", "CR" },
                { "multiCurrency", false },
                { "accountNumber", defAccount },
                { "balances", balances }
            };
        }
    }
    /// <summary>
    /// The host calls GetButton and LoadFile, passing all inputs as named entries.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
