/*
 * Imports a comma-separated statement file into host-supplied tables and reports the outcome
 * through a status label and message boxes. LoadFile skips each line that does not start with an
 * en-GB date and turns the others into transaction rows with a generated FITID. It then adds a
 * single account row holding the summed balance and adds payee rows taken from the memo text.
 * Row-level exceptions are counted by message in one dictionary and shown together once the file
 * has been read. The method returns a dictionary describing the date range and account type, or
 * null when no transaction row was added.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace UtilityWarehouse
{
    /// <summary>
    /// Both members exchange values through string-keyed dictionaries, so each key a caller leaves
    /// out makes the matching lookup throw before any work is done.
    /// </summary>
    public class UtilityWarehouse : IBasicInterface
    {
        public UtilityWarehouse()
        {
        }

        /// <summary>
        /// Builds a text-only toolbar button with a fixed 140 by 35 size, because AutoSize is off;
        /// the "version" argument is kept in Tag as a string.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            ToolStripButton button = new ToolStripButton();
            button.Text = "Utility Warehouse (UK)";
            button.DisplayStyle = ToolStripItemDisplayStyle.Text;
            button.Tag = Conversions.ToString(args["version"]);
            button.Size = new System.Drawing.Size(140, 35);
            button.AutoSize = false;
            button.ForeColor = System.Drawing.Color.Transparent;
            button.AutoToolTip = false;
            return button;
        }

        /// <summary>
        /// Expects the keys table, filePath, currency, accounts, defAccount, progress and
        /// payeeTable; the DataTable and label casts throw if a value has another type.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result;

            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // Counts transactions per date so that each row of the same day gets the next sequence
            // number.
            Dictionary<DateTime, int> FITID = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            // Existing transaction and account rows are cleared so each load replaces them, while
            // payeeTable keeps its rows and only gains new names.
            table.Rows.Clear();
            accounts.Rows.Clear();
            string[] fields = null;
            DataRow transactionRow = null;
            DateTime date = DateTime.MinValue;
            Dictionary<string, int> ErrList = new Dictionary<string, int>();

            // The same number fills both of the first two columns of the single account row,
            // whatever file is loaded.
            string acctNr = "1234567890";
            List<string> payeeList = new List<string>();
            List<string> flags = new List<string>();
            // The final true lets the parser detect the encoding from a byte order mark, with
            // UTF-8 used otherwise.
            using (TextFieldParser textFieldParser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding("utf-8"), true))
            {
                textFieldParser.HasFieldsEnclosedInQuotes = true;
                textFieldParser.Delimiters = new string[1] { "," };
                while (!textFieldParser.EndOfData)
                {
                    try
                    {
                        // On the first line the whole line is read and thrown away, so the next
                        // ReadFields returns the second line and the header never reaches the date
                        // check.
                        if (textFieldParser.LineNumber == 1L)
                        {
                            fields = new string[1] { textFieldParser.ReadLine() };
                        }

                        fields = textFieldParser.ReadFields();
                        // Blank lines, headings or trailing text whose first field is not a
                        // dd/MM-style en-GB date are skipped without being counted as errors.
                        if (!DateTime.TryParse(fields[0].Trim(), System.Globalization.CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.None, out date))
                        {
                            continue;
                        }

                        try
                        {
                            // Parsing before the counter runs lets a bad amount throw first, which
                            // leaves the date count unchanged; the amount comes from column 2, or
                            // column 3 when column 2 is empty, and NumberStyles.Any accepts forms
                            // such as "£1,234.56" or "(12.00)", the latter giving -12.00.
                            decimal.Parse(fields[string.IsNullOrEmpty(fields[2].Trim()) ? 3 : 2].Trim(), NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-GB").NumberFormat);
                            // If the FITID dictionary already contains the date, add 1 to the value, otherwise insert the date with a value of 1
                            if (FITID.ContainsKey(date))
                            {
                                FITID[date] = checked(FITID[date] + 1);
                            }
                            else
                            {
                                FITID.Add(date, 1);
                            }

                            transactionRow = table.NewRow();
                            transactionRow["Date"] = date;
                            transactionRow["Memo"] = Regex.Replace(fields[1].Trim(), @"\s+", " ");
                            // The ID is "FITID", the date as yyyyMMdd and the day's count padded
                            // to three digits, so the third row of a day ends in "003"; a count
                            // above 999 gives four digits.
                            transactionRow["FITID"] = "FITID" + Strings.Format(date, "yyyyMMdd") + FITID[date].ToString("D3");
                            transactionRow["Amount"] = decimal.Parse(fields[string.IsNullOrEmpty(fields[2].Trim()) ? 3 : 2].Trim(), NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-GB").NumberFormat);
                            // Only amounts above zero are credits; negative amounts become DEBIT.
                            transactionRow["TRNTYPE"] = decimal.Compare(Conversions.ToDecimal(transactionRow["Amount"]), 0m) > 0 ? "CREDIT" : "DEBIT";
                            if (fields[1].Contains("-"))
                            {
                                try
                                {
                                    // The payee is the text before the first hyphen, cut to what
                                    // follows the last asterisk, so "SHOP*STORE 12 - LONDON" gives
                                    // "STORE 12".
                                    string payee = fields[1].Split('-').First().Trim();
                                    if (payee.Contains("*"))
                                        payee = payee.Split('*').Last().Trim();
                                    transactionRow["Payee"] = payee;
                                    if (!payeeList.Contains(payee))
                                    {
                                        // The entry pairs the payee with the text after the last
                                        // hyphen, here "STORE 12| LONDON", and the payee pass
                                        // later splits it back apart on the bar.
                                        payeeList.Add(payee + "|" + fields[1].Split('-').Last());
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);


                                    // Check if message already saves, if so add 1, if not insert at 1
                                    if (ErrList.ContainsKey(ex.Message))
                                    {
                                        ErrList[ex.Message] = checked(ErrList[ex.Message] + 1);
                                    }
                                    else
                                    {
                                        ErrList.Add(ex.Message, 1);
                                    }

                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors are grouped by message text, so a fault that repeats on many
                            // rows shows up as one line with a count.
                            ProjectData.SetProjectError(ex);

                            // Check if message already saves, if so add 1, if not insert at 1
                            if (ErrList.ContainsKey(ex.Message))
                            {
                                ErrList[ex.Message] = checked(ErrList[ex.Message] + 1);
                            }
                            else
                            {
                                ErrList.Add(ex.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }

                        try
                        {
                            // Only add rows with a value
                            if (decimal.Compare(Conversions.ToDecimal(transactionRow["Amount"]), 0m) != 0)
                            {
                                table.Rows.Add(transactionRow);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);


                            // Check if message already saves, if so add 1, if not insert at 1
                            if (ErrList.ContainsKey(ex.Message))
                            {
                                ErrList[ex.Message] = checked(ErrList[ex.Message] + 1);
                            }
                            else
                            {
                                ErrList.Add(ex.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors caught here, such as a line with fewer fields than indexed, go
                        // only to the debug output and are not counted in ErrList.
                        ProjectData.SetProjectError(ex);
                        Debug.WriteLine(ex.Message);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            // If there are no rows, not a valid imp file
            if (table.Rows.Count == 0)
            {
                // Returning null with the status text set is how the caller learns that the import
                // failed.
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            else
            {

                // Show message box if there are any flags that are not known
                try
                {
                    if (flags.Count > 0)
                    {
                        MessageBox.Show("The following flags on transactions are not known.\r\nPlease send file sample to: support@galrinor.com" + "\r\n" + string.Join("\r\n", flags.Distinct().ToArray()), "Unknown transaction flags", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Debug.WriteLine(ex.Message);
                    ProjectData.ClearProjectError();
                }

                // Add account details
                try
                {
                    // The balance is the sum of the amounts of every added row, so rows of -20.00
                    // and 5.00 give -15.00.
                    decimal balance = table.Rows.Cast<object>().Select((object x) => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum();
                    DataRow accountRow = accounts.NewRow();
                    // The six values are placed by position, so their order has to match the
                    // column order of the accounts table; the balance is stored as a string.
                    accountRow.ItemArray = new object[6] { acctNr, acctNr, "Credit Card", currency, Conversions.ToString(balance), 1 };
                    accounts.Rows.Add(accountRow);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);

                    // Check if message already saves, if so add 1, if not insert at 1
                    if (ErrList.ContainsKey(ex.Message))
                    {
                        ErrList[ex.Message] = checked(ErrList[ex.Message] + 1);
                    }
                    else
                    {
                        ErrList.Add(ex.Message, 1);
                    }

                    ProjectData.ClearProjectError();
                }

                if (payeeList.Count > 0)
                {
                    // The pattern matches from the start of the text, so Match returns its first
                    // 32 characters at most; longer names are cut there.
                    Regex payeeShortener = new Regex(@".{0,32}");
                    foreach (string item in payeeList)
                    {
                        try
                        {
                            if (string.IsNullOrEmpty(item))
                            {
                                continue;
                            }

                            // Add payee if not known yet, name cut to at most 32 characters
                            string payeeName = payeeShortener.Match(Regex.Replace(item.Split('|').First().Trim(), @"\s+", " ")).Value.Trim();
                            // The name comparison is exact and case-sensitive, so a name that is
                            // already in the table, or was added earlier in this loop, is not
                            // added again.
                            if (!payeeTable.Rows.Cast<object>().Select((object x) => Conversions.ToString(((DataRow)x)["NAME"])).ToList()
                                .Contains(payeeName))
                            {
                                DataRow payeeRow = payeeTable.NewRow();
                                payeeRow["NAME"] = payeeName;
                                // The city is the last space-separated word after the bar, so "
                                // HIGH ST LONDON" gives "LONDON".
                                payeeRow["CITY"] = item.Split('|').Last().Trim().Split(' ').Last().Trim();
                                // The address is the text after the bar with the city text removed
                                // and trimmed, giving "HIGH ST" in that example; Replace removes
                                // every occurrence of the city text, not only the last one.
                                payeeRow["ADDR1"] = item.Split('|').Last().Replace(Information.IsDBNull(RuntimeHelpers.GetObjectValue(payeeRow["CITY"])) ? string.Empty : Conversions.ToString(payeeRow["CITY"]), string.Empty).Trim();
                                payeeTable.Rows.Add(payeeRow);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);



                            // Check if message already saves, if so add 1, if not insert at 1
                            if (ErrList.ContainsKey(ex.Message))
                            {
                                ErrList[ex.Message] = checked(ErrList[ex.Message] + 1);
                            }
                            else
                            {
                                ErrList.Add(ex.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                }

                // The sort is set on the default view only, so the underlying row order stays as
                // the rows were added.
                table.DefaultView.Sort = "Date, FITID ASC";
                progress.Text = "Ready ...";
                if (ErrList.Count > 0)
                {

                    // show message box listing each error, with count next to error message
                    StringBuilder replacementSb = new StringBuilder();
                    // Each distinct message becomes a line such as "Input string was not in a
                    // correct format. (4)".
                    Array.ForEach<string>(ErrList.Keys.ToArray(), delegate (string x) { replacementSb.Append(x + " (" + Conversions.ToString(ErrList[x]) + ")\r\n"); });
                    MessageBox.Show(replacementSb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    replacementSb.Length = 0;
                }
                // Values from the column at index 1 are sorted so that the first and last entries
                // give the earliest and latest dates, which are returned as startDate and endDate.
                List<DateTime> dates = table.Rows.Cast<object>().Select((object x) => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q).ToList();
                // Every successful load reports account type "CR", a single currency, no account
                // number and "GBP" as the primary currency, whatever the currency argument held.
                result = new Dictionary<string, object>
                {
                    {
                        "startDate",
                        dates.First()
                    },

                    {
                        "endDate",
                        dates.Last()
                    },

                    {
                        "acType",
                        "CR"
                    },

                    {
                        "multiCurrency",
                        false
                    },

                    {
                        "accountNumber",
                        null
                    },

                    {
                        "priCur",
                        "GBP"
                    }
                };
            }
            return result;
        }
    }
    /// <summary>
    /// Both members exchange values through string-keyed dictionaries rather than typed parameters.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
