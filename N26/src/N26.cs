using System;
using System.Linq;

namespace N26
{
    /// <summary>
    /// Import plug-in for N26 CSV exports, loaded through IBasicInterface.
    /// </summary>
    public class N26 : IBasicInterface
    {
        public bool ownDialog;

        public N26()
        {
            ownDialog = true; // Default to using our own dialog.
        }

        /// <summary>
        /// Expects the keys table, filePath, currency, accounts, defAccount, progress and
        /// payeeTable in args; a missing key throws before the dialog opens.
        /// </summary>
        public System.Collections.Generic.Dictionary<string, object> LoadFile(System.Collections.Generic.Dictionary<string, object> args)
        {
            System.Data.DataTable table = (System.Data.DataTable)args["table"];
            string filePath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["filePath"]);
            string currency = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["currency"]);
            System.Data.DataTable accounts = (System.Data.DataTable)args["accounts"];
            string defAccount = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["defAccount"]);
            System.Windows.Forms.ToolStripStatusLabel progress = (System.Windows.Forms.ToolStripStatusLabel)args["progress"];

            var FITIDCount = new System.Collections.Generic.Dictionary<DateTime, int>();
            System.Data.DataTable payeeTable = (System.Data.DataTable)args["payeeTable"];

            string[] currentRow;
            System.Data.DataRow dr = null;
            DateTime tempDate = DateTime.MinValue;
            var errors = new System.Collections.Generic.Dictionary<string, int>();

            string defCurrency = "EUR";

            var enUSCulture = new System.Globalization.CultureInfo("en-US");
            var deCulture = new System.Globalization.CultureInfo("de-DE");

            using (var openDialog = new System.Windows.Forms.OpenFileDialog()
            {
                Title = "N26 (DE) CSV file.",
                Filter = "CSV Files (*.csv)|*.csv;"
            })
            {
                // Cancelling the dialog leaves the table and accounts untouched.
                if (openDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    // Clear table and accounts in case user opened file and overwrote them.
                    table.Rows.Clear();
                    // Both tables are cleared only after a file is chosen, so a new load replaces
                    // earlier data instead of appending.
                    accounts.Rows.Clear();
                    filePath = openDialog.FileName;

                    // Read file, parsing CSV.
                    using (Microsoft.VisualBasic.FileIO.TextFieldParser parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.UTF8))
                    {
                        parser.HasFieldsEnclosedInQuotes = true;
                        // The delimiter is taken from the first line, so files exported with either
                        // comma or semicolon read the same.
                        string firstLine = System.IO.File.ReadLines(filePath, System.Text.Encoding.UTF8).FirstOrDefault() ?? string.Empty;
                        parser.Delimiters = firstLine.Contains(";") ? new string[] { ";" } : new string[] { "," };

                        while (!parser.EndOfData)
                        {
                            // Any failure, such as a short row or bad amount, skips only that row;
                            // messages are counted per distinct text so repeats collapse into one
                            // line.
                            try
                            {
                                // Row in CSV array.
                                currentRow = parser.ReadFields();

                                // Expected
                                //  0: "Booking Date", "Value Date", "Partner Name", "Partner Iban", "Type", "Payment Reference",
                                //  6: "Account Name", "Amount (EUR)", "Original Amount", "Original Currency", "Exchange Rate"

                                // Check if date is valid, if not (header) then skip row.
                                if (!DateTime.TryParseExact(currentRow[0].Trim(), new string[] { "yyyy-M-d", "yyyy-M-dd", "yyyy-MM-dd", "yyyy-MM-d" }, null, System.Globalization.DateTimeStyles.None, out tempDate))
                                { continue; }

                                // Create dictionary if it doesn't exist and create date entry and add one to the count.
                                if (FITIDCount.ContainsKey(tempDate))
                                { FITIDCount[tempDate]++; }
                                else { FITIDCount.Add(tempDate, 1); }

                                // Create transaction.
                                dr = table.NewRow();

                                // The ID is the booking date plus a per-date counter padded to
                                // three digits, e.g. the second row dated 2023-04-05 gets
                                // FITID20230405002. IDs depend on file order, so reordering rows
                                // changes them, and a fourth digit appears after 999 rows on one
                                // day.
                                dr["FITID"] = $"FITID{Microsoft.VisualBasic.Strings.Format(tempDate, "yyyyMMdd")}{FITIDCount[tempDate]:D3}";
                                dr["Account"] = defAccount;
                                dr["Date"] = tempDate;

                                // If table has value date column and can be parsed, add it.
                                if (table.Columns.Contains("valueDate")
                                    && DateTime.TryParseExact(currentRow[1].Trim(), new string[] { "yyyy-M-d", "yyyy-M-dd", "yyyy-MM-dd", "yyyy-MM-d" }, null, System.Globalization.DateTimeStyles.None, out tempDate))
                                {
                                    // This reuses tempDate after the FITID and Date have already
                                    // been set, so the booking date is not lost.
                                    dr["valueDate"] = tempDate;
                                }

                                dr["Currency"] = defCurrency;
                                // A comma in the amount switches to German parsing, where it is
                                // the decimal separator, e.g. "-12,50" becomes -12.5; otherwise
                                // en-US is used. The result is stored as formatted text, so a
                                // parse failure drops the row into the error list.
                                dr["Amount"] = double.Parse(currentRow[7].Trim(), System.Globalization.NumberStyles.Any, (currentRow[7].Trim().Contains(",") ? deCulture : enUSCulture)).ToString("N2"); // If numbers uses comma assume its German.

                                // Zero amounts count as DEBIT, and a "Fee" type takes precedence
                                // over the sign. The sign is read back from the formatted Amount
                                // string.
                                dr["TRNTYPE"] = (currentRow[4].Trim().Equals("Fee") ? "FEE" : (Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(dr["Amount"]) > 0 ? "CREDIT" : "DEBIT"));
                                // Memo falls back to type, account name and partner name when the payment reference is empty.
                                dr["Memo"] = (string.IsNullOrEmpty(currentRow[5].Trim()) ? $"{currentRow[4].Trim()} {currentRow[6].Trim()} {currentRow[2].Trim()}".Trim() : currentRow[5].Trim());

                                // Add payee name
                                if (!string.IsNullOrEmpty(currentRow[2].Trim()))
                                {
                                    // Payee Name.
                                    dr["Payee"] = currentRow[2].Trim();
                                }

                                // Add row to table.
                                table.Rows.Add(dr);
                            }
                            catch (System.Exception ex)
                            {
                                // Add exceptions to dictionary.
                                if (errors.ContainsKey(ex.Message))
                                { errors[ex.Message]++; }
                                else { errors.Add(ex.Message, 1); }
                            }
                        }
                    }

                    // Check if data has entries, if not then exit.
                    if (table.Rows.Count == 0)
                    {
                        // Reached when no row had a parseable booking date or every dated row
                        // failed.
                        progress.Text = "ERROR: File does not contain any transactions.";

                        // See if there are any errors.
                        if (errors.Count > 0)
                        {
                            // Show errors.
                            var msg = new System.Text.StringBuilder();
                            // Each distinct message is shown once with its count in brackets.
                            Array.ForEach(errors.Keys.ToArray(), delegate (string x) { msg.Append(x + " (" + errors[x] + ")\r\n"); });
                            System.Windows.Forms.MessageBox.Show(msg.ToString(), "Errors loading file.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                            msg.Length = 0;
                        }
                        // Nothing loaded: no result, so the program reports the error.
                        return null;
                    }

                    // Sort table.
                    table.DefaultView.Sort = "Date, FITID ASC";

                    // Create account row and add it to the table.
                    var ar = accounts.NewRow();
                    // The balance is the sum of every loaded Amount, converted from the stored
                    // text back to decimal. The column order must match the accounts table layout.
                    ar.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", "EUR", System.Linq.Enumerable.Sum(from x in System.Linq.Enumerable.Cast<object>((System.Collections.IEnumerable)table.Rows) select (System.Data.DataRow)x, x => Microsoft.VisualBasic.CompilerServices.Conversions.ToDecimal(x["Amount"])) };
                    accounts.Rows.Add(ar);
                    var dates = table.Rows.Cast<System.Data.DataRow>().Select(x => (DateTime)x["Date"]).ToList();
                    return new System.Collections.Generic.Dictionary<string, object> { { "startDate", dates.Min() }, { "endDate", dates.Max() }, { "acType", "CR" }, { "multiCurrency", false } };
                }
            }

            return null;
        }

        /// <summary>
        /// The button carries the host's version string in its Tag.
        /// </summary>
        public System.Windows.Forms.ToolStripButton GetButton(System.Collections.Generic.Dictionary<string, object> args)
        {
            return new System.Windows.Forms.ToolStripButton()
            {
                Text = "N26 (DE)",
                DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text,
                Tag = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
