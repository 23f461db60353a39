/*
 * Reads a comma-separated statement file into the caller's transaction DataTable and adds one
 * account row to the caller's account table. Each record whose first field parses as a date is
 * turned into a row with a signed amount, a transaction type taken from the description prefix,
 * and a FITID built from the date and a per-date sequence number. Records that throw are tallied
 * by exception message. After the loop the method settles the currency, fills in a balance if none
 * was read, and returns the date range and account details. GetButton builds the toolbar button
 * for this importer.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Globalization;
using Microsoft.VisualBasic.FileIO;
using System.Linq;

namespace CommonWealthBankAU
{
    public class CommonWealthBank : CommonWealthBankAU.IBasicInterface
    {
        public CommonWealthBank()
        {
        }

        /// <summary>
        /// All seven keys read below must be present or the method throws before parsing. It
        /// returns null when no row was added.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var dataTable = (DataTable)args["table"];
            var filePath = args["filePath"].ToString();
            var currency = args["currency"].ToString();
            var accountTable = (DataTable)args["accounts"];
            var accountNumber = args["defAccount"].ToString();
            var lbl = (ToolStripStatusLabel)args["progress"];
            // This is the caller's dictionary. It is added to in place and returned, so keys
            // already present keep their values.
            var balances = (Dictionary<string, double>)args["balances"];

            // These are column positions within each record. Index 2 is read directly below as the
            // currency and is also used as the balances key.
            var fieldsDict = new Dictionary<string, int>
            {
                { "Date", 0 },
                { "Description", 1 },
                { "Amount Debit", 3 },
                { "Amount Credit", 4 },
                { "Balance", 5 }
            };

            // Counts rows per date to number them in the FITID. A record still takes a number if
            // it later throws or is dropped for a zero amount.
            var lastDates = new Dictionary<DateTime, int>();
            var acType = "Current / Checking";
            DataRow row = null;

            var txIssues = new Dictionary<string, int>();

            string[] fields = null;

            // This culture governs both the date formats and the number parsing below.
            var cInfo = CultureInfo.CreateSpecificCulture("en-AU");
            DateTime dt = DateTime.MinValue;

            // Clearing both tables makes each call replace earlier data rather than append to it.
            dataTable.Rows.Clear();
            accountTable.Rows.Clear();
            var parser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252));
            using (parser)
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };

                while (!parser.EndOfData)
                {
                    fields = parser.ReadFields();

                    // Records whose first field matches none of these formats are skipped without
                    // being counted in txIssues.
                    if (DateTime.TryParseExact(
                        fields[fieldsDict["Date"]],
                        new string[] { "d/M/yyyy", "dd/M/yyyy", "d MMM yyyy", "dd MMM yyyy" },
                        cInfo,
                        DateTimeStyles.None,
                        out dt))
                    {
                        // Any exception in a record is caught and counted, so one bad record does
                        // not stop the load.
                        try
                        {
                            row = dataTable.NewRow();

                            row["Date"] = dt;

                            if (lastDates.ContainsKey(Convert.ToDateTime(row["Date"])))
                            {
                                lastDates[Convert.ToDateTime(row["Date"])] += 1;
                            }
                            else
                            {
                                lastDates.Add(Convert.ToDateTime(row["Date"]), 1);
                            }

                            // amount
                            row["Amount"] = (string.IsNullOrEmpty(fields[fieldsDict["Amount Debit"]]) ? 1 : -1) * Convert.ToDouble(fields[fieldsDict[string.IsNullOrEmpty(fields[fieldsDict["Amount Debit"]]) ? "Amount Credit" : "Amount Debit"]], cInfo);
                            // The amount above is the credit field when the debit field is empty,
                            // otherwise the negated debit. For example, debit "12.50" gives -12.5
                            // and credit "40" gives 40.
                            row["Currency"] = fields[2];
                            // This is the default type, and the description checks below may
                            // override it.
                            row["TRNTYPE"] = (Convert.ToDouble(row["Amount"]) > 0 ? "CREDIT" : "DEBIT");
                            row["Memo"] = fields[fieldsDict["Description"]].Trim();
                            // The third row on a given date ends in "003", after "FITID" and the
                            // date as yyyyMMdd.
                            row["FITID"] = "FITID" + Convert.ToDateTime(row["Date"]).ToString("yyyyMMdd") + (lastDates[Convert.ToDateTime(row["Date"])].ToString("D3"));

                            // Only the first matching prefix applies, and the match is
                            // case-sensitive.
                            if (fields[fieldsDict["Description"]].StartsWith("Direct Debit") ||
                                fields[fieldsDict["Description"]].StartsWith("Direct Credit"))
                            {
                                var words = fields[fieldsDict["Description"]].Split(' ');
                                row["TRNTYPE"] = "DIRECTDEBIT";
                                // For "Direct Debit 123 Acme Pty", Reference is "123" and Payee is
                                // "Acme Pty". A description with fewer than three words throws on
                                // words[2] and is counted as an issue.
                                row["Payee"] = string.Join(" ", words.Where(x => Array.IndexOf(words, x) > 2).Select(x => x).ToArray());
                                row["Reference"] = words[2].Trim();
                            }
                            else if (fields[fieldsDict["Description"]].StartsWith("Transfer To"))
                            {
                                row["TRNTYPE"] = "XFER";
                            }
                            else if (fields[fieldsDict["Description"]].StartsWith("Transaction Fee") ||
                                fields[fieldsDict["Description"]].StartsWith("Account Fee"))
                            {
                                row["TRNTYPE"] = "FEE";
                            }
                            else if (fields[fieldsDict["Description"]].StartsWith("Debit Interest"))
                            {
                                row["TRNTYPE"] = "INT";
                            }
                            else if (fields[fieldsDict["Description"]].StartsWith("Facility Line Fee"))
                            {
                                // Only the payee changes here, so the type stays as set from the
                                // amount's sign.
                                row["Payee"] = fields[fieldsDict["Description"]].Replace("Facility Line Fee", string.Empty).Trim();
                            }

                            // Read balances
                            if (!string.IsNullOrEmpty(fields[2].Trim()) && !balances.ContainsKey(fields[2].Trim()))
                            {
                                // Only the first balance seen for each currency is kept. If it
                                // fails to parse, the exception skips the row add below.
                                balances.Add(fields[2].Trim(), double.Parse(fields[fieldsDict["Balance"]], cInfo));
                            }

                            // Zero-amount rows are dropped here.
                            if (Convert.ToDecimal(row["Amount"]) != 0)
                            {
                                dataTable.Rows.Add(row);
                            }

                        }
                        catch (Exception exc)
                        {
                            if (txIssues.ContainsKey(exc.Message))
                            {
                                txIssues[exc.Message] += 1;
                            }
                            else
                            {
                                txIssues.Add(exc.Message, 1);
                            }
                        }
                    }
                }
            }

            // With no rows, each distinct error is shown as "message (count)" and null is
            // returned.
            if (dataTable.Rows.Count == 0)
            {
                if (txIssues.Count > 0)
                {
                    var errorMsg = new StringBuilder();
                    Array.ForEach(txIssues.Keys.ToArray(), x => { errorMsg.Append(x + " (" + txIssues[x] + ")\r\n"); });
                    MessageBox.Show(
                        errorMsg.ToString(),
                        "Errors loading file.",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information);
                    errorMsg.Length = 0;
                }
                lbl.Text = "ERROR: File does not contain any transactions that were successfully parsed.";
                return null;
            }

            // Falls back to "AUD" when no loaded row carries the requested currency.
            if ((!dataTable.Rows.Cast<DataRow>().Select(x => x["Currency"]).Distinct().ToArray().Contains(currency)))
            {
                currency = "AUD";
            }

            // calculate balance from loaded transactions
            if (balances.Keys.Count == 0)
            {
                // Used only when the file supplied no balance. The decimal sum of all amounts
                // becomes the balance for the chosen currency.
                balances.Add(currency, Convert.ToDouble(dataTable.Rows.Cast<DataRow>().Select(x => Convert.ToDecimal(x["Amount"])).Sum()));
            }

            // Reads column index 1 of each row as the date, so the table's column order must put
            // Date there. The list cannot be empty here.
            var _qSorted = dataTable.AsEnumerable()
                .Select(x => Convert.ToDateTime(x[1]))
                .OrderBy(q => q)
                .ToList<DateTime>();

            // Sort data table
            dataTable.DefaultView.Sort = "Date, FITID ASC";

            // Add account rows to account table
            var accountRow = accountTable.NewRow();
            // The values must follow the account table's column order. The balance lookup uses the
            // currency settled above.
            accountRow.ItemArray = new object[] {
                        accountNumber,    // AccRef
                        accountNumber,    // Name
                        acType, // Type
                        currency,           // Currency
                        balances[currency] // Balance
            };

            accountTable.Rows.Add(accountRow);

            lbl.Text = "Ready ...";

            // multiCurrency is always false, and the dates come from the sorted list.
            return new Dictionary<string, object>
            {
                { "startDate", _qSorted.First() },
                { "endDate", _qSorted.Last() },
                { "acType", "CR" },
                { "multiCurrency", false },
                { "accountNumber", accountNumber },
                { "balances", balances },
                { "priCur", currency }
            };
        }

        /// <summary>
        /// The caller's "version" value goes into Tag. AutoSize is off, so the 140×35 size holds.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            var returnValue = new ToolStripButton();
            returnValue.Text = "Commonwealth Bank (AU)";
            returnValue.DisplayStyle = ToolStripItemDisplayStyle.Text;
            returnValue.Tag = args["version"].ToString();
            returnValue.Size = new Size(140, 35);
            returnValue.AutoSize = false;
            returnValue.ForeColor = Color.Transparent;
            returnValue.AutoToolTip = false;
            return returnValue;
        }
    }
}
