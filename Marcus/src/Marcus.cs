/*
 * Reads a comma- or tab-delimited bank export into a caller-supplied transaction table, then
 * builds one accounts-table row for each account it found. LoadFile takes its tables, currency,
 * status label and balance dictionary from the args dictionary and clears both tables. It skips
 * lines until a header whose first field is TransactionDate, then turns each later line with a
 * parseable date into one transaction row. Failed lines are tallied by message and shown together
 * once parsing ends. The method returns the date range and fixed account settings, or null if no
 * rows loaded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime;

namespace Marcus
{
    public class Marcus : IBasicInterface
    {
        /// <summary>
        /// A missing args key throws KeyNotFoundException and a wrong type throws
        /// InvalidCastException, both before either table is cleared.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> LoadFileRet = default;
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // The balances dictionary belongs to the caller and is only added to here, so an
            // account already present keeps its earlier balance.
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // [CSV column index]
            var mapping = new Dictionary<string, int>() { { "Date", 0 }, { "Amount", 4 }, { "Memo", 5 }, { "Payee1", 7 }, { "Payee", 9 }, { "DRCR", 3 } };

            // FITID dictionary
            var FITIDs = new Dictionary<DateTime, int>();

            // CSV fields
            string[] fields = null;

            // Transaction date
            var transactionDate = DateTime.MinValue;

            // Create an error dictionary.
            Dictionary<string, int> Errors = new Dictionary<string, int>();

            // Clear OFX & Account tables
            table.Rows.Clear();
            // Both tables are emptied before the file is opened, so a file that cannot be read
            // still leaves them empty.
            accounts.Rows.Clear();

            // Read from the file...
            var MarcusParser = new TextFieldParser(filePath);
            // The using block disposes the parser when reading ends or when an exception leaves
            // the block.
            using (MarcusParser)
            {
                MarcusParser.HasFieldsEnclosedInQuotes = true;
                // Fields may be split by commas or tabs, and quoted fields may contain either
                // character.
                MarcusParser.Delimiters = new string[] { ",", "\t" };

                // ... until all text is parsed
                while (!MarcusParser.EndOfData)
                {
                    // Read line
                    fields = MarcusParser.ReadFields();

                    // Validate header string & process remaining lines
                    if (fields[0].Trim().Equals("TransactionDate"))
                    {
                        // Clear FITIDs
                        FITIDs = new Dictionary<DateTime, int>();

                        // Create new transaction data row
                        DataRow dr = null;

                        // Read until EOF
                        while (!MarcusParser.EndOfData)
                        {
                            // Read line
                            fields = MarcusParser.ReadFields();

                            // Only process transactions
                            if (DateTime.TryParseExact(fields[0].Trim(), "yyyyMdd",
                                CultureInfo.CurrentUICulture, DateTimeStyles.None,
                                out transactionDate))
                            {
                                // Only lines after the exact TransactionDate header reach this
                                // point, and only if their first field parses as a date; all other
                                // lines are skipped without an error. Any exception below drops
                                // just this line and is counted by its message.
                                try
                                {
                                    // Increment FITID index
                                    if (FITIDs.ContainsKey(transactionDate))
                                    {
                                        // Counts rows per date to give each row a sequence number;
                                        // checked makes an overflow throw into the catch instead
                                        // of wrapping.
                                        FITIDs[transactionDate] = checked(FITIDs[transactionDate] + 1);
                                    }
                                    // Create new index
                                    else
                                    {
                                        // The first row on a date gets sequence number 1.
                                        FITIDs.Add(transactionDate, 1);
                                    }

                                    // Create & populate new transaction record 
                                    dr = table.NewRow();
                                    // The id is FITID, then the date with time digits, then the
                                    // per-date count padded to three digits, so the second row on
                                    // a day ends in 002; counts restart at each header.
                                    dr["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(transactionDate, "yyyyMMddhhmmss"), FITIDs[transactionDate]);
                                    dr["Date"] = transactionDate;
                                    // The amount comes from the third column; NumberStyles.Any
                                    // accepts currency symbols, thousands separators, signs and
                                    // parentheses.
                                    dr["Amount"] = decimal.Parse(fields[2].Trim(), NumberStyles.Any);
                                    // A zero amount counts as DEBIT; only positive amounts are
                                    // CREDIT.
                                    dr["TRNTYPE"] = Conversions.ToDecimal(dr["Amount"]) > 0.0M ? "CREDIT" : "DEBIT";
                                    dr["Currency"] = currency;
                                    // The sixth column is padded on the left to nine characters
                                    // with asterisks, so 1234 becomes *****1234; longer values
                                    // stay unchanged.
                                    dr["Account"] = fields[5].Trim().PadLeft(9, '*');
                                    if (balances.ContainsKey(Conversions.ToString(dr["Account"])) == false)
                                    {
                                        // The first row seen for an account sets its balance from
                                        // the fourth column, and later rows leave it alone. This
                                        // runs before Rows.Add, so every account in the table has
                                        // a balance entry.
                                        balances.Add(Conversions.ToString(dr["Account"]), Convert.ToDouble(decimal.Parse(fields[3].Trim(), NumberStyles.Any)));
                                    }

                                    // Replace multiple spaces in Memo with single spaces
                                    dr["Memo"] = Regex.Replace(fields[1].Trim(), @"\s+", " ");

                                    // Add new table record
                                    table.Rows.Add(dr);
                                }
                                catch (Exception ex)
                                {
                                    // Sets the Visual Basic Err state for the duration of the
                                    // handler; it is cleared again after counting.
                                    ProjectData.SetProjectError(ex);
                                    var except = ex;

                                    // Add exception to dictionary if it doesn't exist
                                    if (Errors.ContainsKey(except.Message))
                                    {
                                        // A repeated message is counted instead of listed again,
                                        // so three bad amounts with the same message give one
                                        // entry with count 3.
                                        Errors[except.Message] = checked(Errors[except.Message] + 1);
                                    }
                                    else
                                    {
                                        Errors.Add(except.Message, 1);
                                    }

                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }
                }
            }

            // Rows that failed are reported, whether or not others loaded
            if (Errors.Count > 0)
            {
                // Dump errors
                var ErrMsg = new StringBuilder();
                // Builds one line for each distinct message, followed by its count in parentheses.
                Array.ForEach(Errors.Keys.ToArray(), (string x) => ErrMsg.Append((x + " (" + Conversions.ToString(Errors[x]) + ")\r\n")));
                // [not safe for localization]
                MessageBox.Show(ErrMsg.ToString(), "Errors loading Marcus: file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }

            // Good data processed?
            if (table.Rows.Count > 0)
            {
                // The status label changes only when at least one row loaded.
                progress.Text = "Ready ... ";

                // Sort rows on date/FITID
                table.DefaultView.Sort = "Date, FITID ASC";

                // Populate Gnucash account data
                foreach (string accNo in (from x in table.Rows.Cast<DataRow>()
                                          where Information.IsDBNull(x["Account"]) == false
                                          select Conversions.ToString(x["Account"]) into r
                                          select r).Distinct().ToArray())
                {
                    // Creates one account row for each distinct non-null account in the loaded
                    // transactions.
                    DataRow dr = accounts.NewRow();
                    // Column order is the account number twice, the type label, the currency and
                    // the balance from the balances dictionary.
                    dr.ItemArray = new object[] { accNo, accNo, "Savings / Deposit", currency, balances[accNo] };
                    accounts.Rows.Add(dr);
                }

                // Parse all Date values in the transaction table
                var Dates = (from x in table.Rows.Cast<DataRow>()
                             where Information.IsDBNull(x["Date"]) == false
                             select Conversions.ToDate(x["Date"])).OrderBy(q => q).ToList();

                // Manual garbage collection
                GC.WaitForPendingFinalizers();
                // Dates cannot be empty here, because every added row has a Date, so First and
                // Last give the earliest and latest transaction dates.
                GC.Collect();

                // Return dates & account type
                LoadFileRet = new Dictionary<string, object> { { "startDate", Dates.First() }, { "endDate", Dates.Last() }, { "rates", null }, { "acType", "SA" }, { "multiCurrency", false }, { "accountNumber", null } };
            }
            else
            {
                // Null means no transaction loaded, for example no header was found or every dated
                // line failed.
                LoadFileRet = null;
            }

            return LoadFileRet;

        }

        /// <summary>
        /// Builds a text-only toolbar button; args must contain version, whose text is stored in
        /// Tag.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // AutoSize is off, so the button keeps the 140 by 35 size.
            return new ToolStripButton { Text = "Marcus:", DisplayStyle = ToolStripItemDisplayStyle.Text, Tag = Conversions.ToString(args["version"]), Size = new Size(140, 35), AutoSize = false, ForeColor = Color.Transparent, AutoToolTip = false };
        }

    }
}
