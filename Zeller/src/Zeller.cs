/*
 * Imports Zeller (AU) CSV exports into the caller's transaction and account tables through the
 * IBasicInterface contract. LoadFile has the user pick a file in its own dialog and recognises one
 * of two header layouts. It turns each row with a parsable date and time into a transaction row,
 * and for the first layout also adds a separate fee row. Row failures are tallied by message and
 * shown together at the end rather than stopping the import. When rows exist, account rows are
 * added and a summary dictionary with the date range is returned; cancelling, an empty result or a
 * later failure returns null.
 */
using System;
using System.Collections.Generic;
using IO = System.IO;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Text;
using Microsoft.VisualBasic.FileIO;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace Zeller
{
    public class Zeller: IBasicInterface
    {
        public bool ownDialog;
        public Zeller() {
            this.ownDialog = true;
        }

        /// <summary>
        /// Expects the keys table, filePath, currency, accounts, dateFormat, defAccount, progress
        /// and balances in args; a missing key throws before any dialog appears, and a value of the
        /// wrong type fails its cast.
        /// </summary>
        public Dictionary<String, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable transactions = (DataTable)args["table"];
            string path = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            string acNumber = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // Counts rows per exact timestamp, so that FITIDs built from the date and this count
            // stay distinct when several transactions share the same second.
            Dictionary<DateTime, int> IDs = new Dictionary<DateTime, int>();
            DateTime curDate = DateTime.MinValue;
            // Amounts are parsed with en-US currency rules, so "$1,234.50" gives 1234.5 and a
            // parenthesised "(5.00)" gives -5.
            CultureInfo provider = CultureInfo.GetCultureInfo("en-US");

            // Maps each exception message to the number of rows that raised it; shown to the user
            // after parsing.
            Dictionary<string, int> errors = new Dictionary<string, int>();
            // Distinct timestamps in the order first seen; its first and last entries become
            // startDate and endDate, so these follow file order, not the earliest and latest
            // values.
            List<DateTime> dates = new List<DateTime>();


            // Header of the per-transaction layout; Reference, Date, Time, Type, Status, Site,
            // Subtotal and Fees are read at indexes 0, 1, 2, 3, 4, 8, 10 and 15.
            string[] expectedFields = { "Reference", "Date", "Time", "Type", "Status", "Method", "Last 4", "Source", "Site", "Terminal", "Subtotal", "Surcharge", "TIP", "GST", "Total", "Fees", "POS Register Name", "External Reference", "Notes", "Settlement" };
            // Header of the settlement layout; Reference, Status, Date, Time, Site Name and
            // Settlement are read at indexes 0, 1, 2, 3, 4 and 11.
            string[] expectedFieldsV77 = { "Reference", "Status", "Date", "Time", "Site Name", "Collected", "Merchant Fees", "Refunds", "Pending", "Subtotal", "Owing", "Settlement" };
            string[] currentRow = { };

            using (OpenFileDialog openFileDialog = new OpenFileDialog()
            {
                Title = "Select Zeller (AU) CSV file",
                Filter = "CSV Files (*.csv)|*.csv;"
            })
            {
                if (openFileDialog.ShowDialog() == DialogResult.OK)
                {
                    // Both tables are emptied only after the user confirms a file.
                    transactions.Rows.Clear();
                    accounts.Rows.Clear();
            
                    // Reads the file as code page 1252, splitting on commas and honouring quotes,
                    // so a comma inside a quoted value stays in that value.
                    using (TextFieldParser parser = new TextFieldParser(openFileDialog.FileName, System.Text.Encoding.GetEncoding(1252)))
                    {
                        parser.HasFieldsEnclosedInQuotes = true;
                        parser.Delimiters = new string[] { "," };

                        // The first record is the header and decides which parsing loop runs; if
                        // it matches neither, no rows are added and the empty-table message below
                        // is shown.
                        currentRow = parser.ReadFields();

                        // Intersect yields distinct names, so this holds when every expected name
                        // appears anywhere in the header, with extra columns allowed; values are
                        // still read by fixed position, so the order must match the indexes used
                        // below.
                        if (currentRow.Intersect(expectedFields).Count() == expectedFields.Count())
                        {
                            while (!parser.EndOfData)
                            {
                                try
                                {
                                    currentRow = parser.ReadFields();

                                    // Date and Time are joined with a space and must match the
                                    // user's format, or by default a day-first pattern such as
                                    // "3/4/2023 14:05:07" for 3 April 2023; a row that fails this
                                    // is skipped without being counted as an error.
                                    if (DateTime.TryParseExact(string.Format("{0} {1}", currentRow[1].Trim(), currentRow[2].Trim()), dateFormat != "Default" ? new[] { dateFormat } : new[] { "d/M/yyyy H:mm:ss", "dd/M/yyyy H:mm:ss" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out curDate))
                                    {
                                        if (IDs.ContainsKey(curDate))
                                        {
                                            IDs[curDate]++;
                                        }
                                        else
                                        {
                                            IDs.Add(curDate, 1);
                                        }

                                        var line = transactions.NewRow();
                                        line["Date"] = curDate;
                                        line["Memo"] = string.Format("{0} {1} {2}", currentRow[4].Trim(), currentRow[3].Trim(), currentRow[8].Trim());
                                        // Subtotal keeps its sign for PURCHASE rows and is negated
                                        // for every other type, so a refund of 10.00 becomes -10.
                                        line["Amount"] = double.Parse(currentRow[10].Trim(), NumberStyles.Currency, provider) * (string.Concat(currentRow[3].Trim()) == "PURCHASE" ? 1 : -1);
                                        line["TRNTYPE"] = string.Concat(currentRow[3].Trim()) == "PURCHASE" ? "CREDIT" : "DEBIT";
                                        line["Reference"] = currentRow[0].Trim();
                                        // Trace: the second row stamped 3 April 2023 09:05:07
                                        // gives FITID2023040390507002, because H writes the hour
                                        // without padding and D3 pads the counter to three digits.
                                        line["FITID"] = string.Format("FITID{0:yyyyMMddHmmss}{1:D3}", Conversions.ToDate(line["Date"]), IDs[curDate]);
                                        line["Account"] = acNumber;
                                        transactions.Rows.Add(line);

                                        if (!dates.Contains(curDate))
                                        {
                                            dates.Add(curDate);
                                        }

                                        // A fee becomes its own FEE row only when the Fees column
                                        // parses and is non-zero; its sign is opposite to the
                                        // sale's, so a PURCHASE of 10.00 with a fee of 0.15 yields
                                        // +10 and -0.15.
                                        if (double.TryParse(currentRow[15].Trim(), NumberStyles.Currency, provider, out double fee) && fee != 0)
                                        {
                                            line = transactions.NewRow();
                                            line["Date"] = curDate;
                                            line["Memo"] = string.Format("Fees re: {0} {1} {2}", currentRow[4].Trim(), currentRow[3].Trim(), currentRow[8].Trim());
                                            line["Amount"] = fee * (string.Concat(currentRow[3].Trim()) == "PURCHASE" ? -1 : 1);
                                            line["TRNTYPE"] = "FEE";
                                            line["Reference"] = currentRow[0].Trim();
                                            // Reuses the sale's counter and appends _FEE, so the
                                            // fee's FITID differs from its sale's while the next
                                            // row at the same second still gets a new number.
                                            line["FITID"] = string.Format("FITID{0:yyyyMMddHmmss}{1:D3}_FEE", Conversions.ToDate(line["Date"]), IDs[curDate]);
                                            line["Account"] = acNumber;
                                            transactions.Rows.Add(line);
                                        }
                                    }
                                }
                                catch (Exception err)
                                {
                                    // Any failure in a row, such as a short row indexed past its
                                    // end, an unparsable Subtotal or a malformed line from
                                    // ReadFields, is tallied by message, and the loop continues
                                    // with the next record.
                                    if (errors.ContainsKey(err.Message))
                                    {
                                        errors[err.Message]++;
                                    }
                                    else
                                    {
                                        errors.Add(err.Message, 1);
                                    }
                                }
                            }
                        }
                        else if (currentRow.Intersect(expectedFieldsV77).Count() == expectedFieldsV77.Count())
                        {
                            while (!parser.EndOfData)
                            {
                                try
                                {
                                    currentRow = parser.ReadFields();

                                    // Same date handling as the first layout, but Date and Time
                                    // sit at indexes 2 and 3.
                                    if (DateTime.TryParseExact(string.Format("{0} {1}", currentRow[2].Trim(), currentRow[3].Trim()), dateFormat != "Default" ? new[] { dateFormat } : new[] { "d/M/yyyy H:mm:ss", "dd/M/yyyy H:mm:ss" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out curDate))
                                    {
                                        if (IDs.ContainsKey(curDate))
                                        {
                                            IDs[curDate]++;
                                        }
                                        else
                                        {
                                            IDs.Add(curDate, 1);
                                        }

                                        var line = transactions.NewRow();
                                        line["Date"] = curDate;
                                        // Memo combines Status and Site Name with the parsed date
                                        // written as, for example, 03 Apr 2023.
                                        line["Memo"] = string.Format("{0} {1} {2}", currentRow[1].Trim(), currentRow[4].Trim(), curDate.ToString("dd MMM yyyy"));
                                        // Settlement is negated, so 250.00 in the file is stored
                                        // as -250 and -40.00 as +40; TRNTYPE then follows the
                                        // stored sign, with zero counted as DEBIT.
                                        line["Amount"] = double.Parse(currentRow[11].Trim(), NumberStyles.Currency, provider) * -1;
                                        line["TRNTYPE"] = Conversions.ToDouble(line["Amount"]) > 0 ? "CREDIT" : "DEBIT";

                                        // Reference is set only when present; otherwise the column
                                        // keeps whatever default the table defines.
                                        if (!string.IsNullOrEmpty(currentRow[0].Trim()))
                                        {
                                            line["Reference"] = currentRow[0].Trim();
                                        }
                                        line["FITID"] = string.Format("FITID{0:yyyyMMddHmmss}{1:D3}", Conversions.ToDate(line["Date"]), IDs[curDate]);
                                        line["Account"] = acNumber;
                                        transactions.Rows.Add(line);

                                        if (!dates.Contains(curDate))
                                        {
                                            dates.Add(curDate);
                                        }
                                    }
                                }
                                catch (Exception err)
                                {
                                    if (errors.ContainsKey(err.Message))
                                    {
                                        errors[err.Message]++;
                                    }
                                    else
                                    {
                                        errors.Add(err.Message, 1);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Cancelling the dialog returns null before either table is changed.
                    return null;
                }
            }

            // Reached when the header matched neither layout or no row had a parsable date; the
            // method then falls through to return null.
            if (transactions.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
            }
            else
            {
                try
                {
                    // Sorting the default view leaves the row order of the table itself unchanged.
                    transactions.DefaultView.Sort = "Date, FITID ASC";

                    // Every row added above carries defAccount, so this loop creates a single
                    // account row.
                    foreach (string account in (from w in transactions.Rows.Cast<DataRow>() select w["Account"]).Distinct().ToList())
                    {
                        DataRow newAccount = accounts.NewRow();
                        // ItemArray fills columns by position: number, name, type, currency and
                        // balance; the balance sums Amount over every transaction row, fee rows
                        // included.
                        newAccount.ItemArray = new object[] {
                            account,
                            account,
                            "Current / Checking",
                            currency,
                            (from w in transactions.Rows.Cast<DataRow>() select Conversions.ToDouble(w["Amount"])).Sum()};
                        accounts.Rows.Add(newAccount);
                    }

                    progress.Text = "Ready ...";

                    // Each distinct message is listed with its count in parentheses, one per line,
                    // in a dialog that does not stop the import.
                    if (errors.Count > 0)
                    {
                        StringBuilder toOut = new StringBuilder();
                        Array.ForEach(errors.Keys.ToArray(), (string x) => toOut.Append(string.Concat(new string[]
                        {
                            x,
                            " (",
                            Conversions.ToString(errors[x]),
                            ")\r\n"
                        })));

                        MessageBox.Show(toOut.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        toOut.Length = 0;
                    }
                    // startDate and endDate follow file order; acType, multiCurrency and the
                    // account number are fixed for this importer, and balances is the caller's own
                    // dictionary passed back.
                    return new Dictionary<string, object>
                         {
                             { "startDate", dates.First() },
                             { "endDate", dates.Last() },
                             { "acType", "CR" },
                             { "multiCurrency", false },
                             { "accountNumber", acNumber },
                             { "balances", balances }
                         };
                }
                catch (Exception)
                {
                    // Any failure while building accounts or the summary returns null, but the
                    // transaction rows already added remain in the table.
                    return null;
                }
            }
            return null;
        }

        /// <summary>
        /// Builds a fixed 140 by 35 text-only button; Tag holds the version argument as a string,
        /// and a missing version key throws.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "Zeller (AU)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
