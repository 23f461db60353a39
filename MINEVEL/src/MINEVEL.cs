/*
 * Reads a CSV file of transactions into a table supplied by the caller and adds one summary
 * account row for it, as one loader behind IBasicInterface. LoadFile clears the caller's
 * transaction and account tables and picks one of two column layouts from the first line. It turns
 * each row with a parseable date into a transaction row with a generated FITID, a signed amount
 * and a type. Errors are tallied by message and shown together in one message box after parsing.
 * The summed amounts go into the new account row, and a dictionary with the date range and
 * currency facts goes back to the caller; GetButton supplies the toolbar button for this format.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using System.Text;
using System.Globalization;
using Microsoft.VisualBasic;

namespace MINEVEL
{
    public class MINEVEL : IBasicInterface
    {
        #region Start Up
        public MINEVEL()
        {
        }
        #endregion

        /// <summary>
        /// args must hold table, filePath, currency, accounts, defAccount, progress, payeeTable and
        /// dateFormat; a missing key throws before any work starts. Returns null when no
        /// transaction row was loaded, after writing an error to the progress label.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // Counts the rows seen for each posted DateTime, so rows sharing a date get rising
            // sequence numbers in their FITIDs.
            Dictionary<DateTime, int> DupDetect = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            // Both tables are emptied first, so rows from an earlier load are gone even if this
            // file then fails.
            table.Rows.Clear();
            accounts.Rows.Clear();
            string[] fields = null;
            DataRow row = null;
            DateTime postedDate = DateTime.MinValue;
            Dictionary<string, int> errors = new Dictionary<string, int>();
            List<string> acctCur = new List<string>();
            // Amounts are parsed with US conventions, so "$1,234.50" reads as 1234.5 and a comma
            // acts as a thousands separator.
            CultureInfo provider = CultureInfo.CreateSpecificCulture("en-US");
            // The first layout is used only when the file's first line holds all 14 of these
            // names; extra or reordered columns do not affect that test.
            string[] headers = new[] { "Posting Date", "Transaction Date", "Amount", "Credit Debit Indicator", "type", "Type Group", "Reference", "Instructed Currency", "Currency Exchange Rate", "Instructed Amount", "Description", "Category", "Check Serial Number", "Card Ending" };
            // New rows take these defaults, since no row below sets Account or Currency itself.
            table.Columns["Account"].DefaultValue = defAccount;
            table.Columns["Currency"].DefaultValue = currency;
            // Fields in quotes may contain commas without being split.
            TextFieldParser parser = new TextFieldParser(filePath, System.Text.Encoding.Default)
            {
                HasFieldsEnclosedInQuotes = true,
                Delimiters = new[] { "," }
            };
            try
            {
                // The first line is always consumed as a header in both layouts, so it never
                // becomes a transaction.
                fields = parser.ReadFields();

                if (fields.Intersect(headers).Count() == headers.Length)
                {
                    while (!parser.EndOfData)
                    {
                        fields = parser.ReadFields();
                        // With dateFormat "Default", months and days without leading zeros are
                        // accepted; any other value is the only exact format tried. Lines whose
                        // first field is not such a date, such as blank or summary lines, are
                        // skipped silently.
                        if (DateTime.TryParseExact(fields[0].Trim(),
                                                   Operators.CompareString(dateFormat, "Default", false) == 0 ? new string[] { "M/d/yyyy", "M/dd/yyyy" } : new string[] { dateFormat },
                                                    CultureInfo.InvariantCulture,
                                                    DateTimeStyles.None,
                                                    out postedDate))
                        {
                            if (DupDetect.ContainsKey(postedDate))
                            {
                                DupDetect[postedDate] = DupDetect[postedDate] + 1;
                            }
                            else
                            {
                                DupDetect.Add(postedDate, 1);
                            }

                            row = table.NewRow();
                            row["Date"] = postedDate;
                            // FITID joins "FITID", the date as yyyyMMdd and the per-date count
                            // padded to three digits, so the second row on a day ends in 002; past
                            // 999 the count grows to four digits.
                            row["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(postedDate, "yyyyMMdd"), DupDetect[postedDate]);
                            // DEBIT rows are negated: 12.50 marked debit is stored as -12.5. Any
                            // other indicator, including a blank one, keeps the sign as written.
                            row["Amount"] = double.Parse(fields[2].Trim(), NumberStyles.Currency, provider) * (Operators.CompareString(fields[3].Trim().ToUpper(), "DEBIT", false) == 0 ? -1 : 1);
                            // Any indicator other than DEBIT or CREDIT is recorded as CREDIT.
                            row["TRNTYPE"] = new[] { "DEBIT", "CREDIT" }.Contains(fields[3].Trim().ToUpper()) ? fields[3].Trim().ToUpper() : "CREDIT";
                            // Index 10 is read with no length check, so a short row throws here
                            // and stops the whole load.
                            row["Payee"] = fields[10].Trim();

                            if (fields.Length > 10 && !string.IsNullOrEmpty(fields[10].Trim()))
                            {
                                row["Memo"] = fields[10].Trim();
                            }
                            // The card ending (field 13) is the reference; without one, the check
                            // serial number (field 12) is.
                            if (fields.Length > 13 && !string.IsNullOrEmpty(fields[13].Trim()))
                            {
                                row["Reference"] = fields[13].Trim();
                            } 
                            else if (fields.Length > 12 && !string.IsNullOrEmpty(fields[12].Trim()))
                            {
                                row["Reference"] = fields[12].Trim();
                            }

                            table.Rows.Add(row);
                        }
                    }
                }
                else
                {
                    // Fallback layout: date in field 0, amount in 1, indicator in 2, payee in 9,
                    // memo in 10 and reference in 11.
                    while (!parser.EndOfData)
                    {
                        fields = parser.ReadFields();
                        if (DateTime.TryParseExact(fields[0].Trim(),
                                                   Operators.CompareString(dateFormat, "Default", false) == 0 ? new string[] { "M/d/yyyy", "M/dd/yyyy" } : new string[] { dateFormat },
                                                    CultureInfo.InvariantCulture,
                                                    DateTimeStyles.None,
                                                    out postedDate))
                        {
                            if (DupDetect.ContainsKey(postedDate))
                            {
                                DupDetect[postedDate] = DupDetect[postedDate] + 1;
                            }
                            else
                            {
                                DupDetect.Add(postedDate, 1);
                            }

                            row = table.NewRow();
                            row["Date"] = postedDate;
                            row["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(postedDate, "yyyyMMdd"), DupDetect[postedDate]);
                            row["Amount"] = double.Parse(fields[1].Trim(), NumberStyles.Currency, provider) * (Operators.CompareString(fields[2].Trim().ToUpper(), "DEBIT", false) == 0 ? -1 : 1);
                            row["TRNTYPE"] = new[] { "DEBIT", "CREDIT" }.Contains(fields[2].Trim().ToUpper()) ? fields[2].Trim().ToUpper() : "CREDIT";
                            // Rows must have at least ten fields; a shorter one throws, and the
                            // catch below ends the whole load.
                            row["Payee"] = fields[9].Trim();

                            if (fields.Length > 10 && !string.IsNullOrEmpty(fields[10].Trim()))
                            {
                                row["Memo"] = fields[10].Trim();
                            }
                            if (fields.Length > 11 && !string.IsNullOrEmpty(fields[11].Trim()))
                            {
                                row["Reference"] = fields[11].Trim();
                            }

                            table.Rows.Add(row);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure on any line stops reading the rest of the file. Rows added before it
                // stay, and its message is counted for the summary shown later.
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                if (errors.ContainsKey(e.Message))
                {
                    errors[e.Message] = errors[e.Message] + 1;
                }
                else
                {
                    errors.Add(e.Message, 1);
                }
                ProjectData.ClearProjectError();
            }
            finally
            {
                // The parser is disposed whether or not parsing failed, which releases the file.
                if (parser != null)
                {
                    parser.Dispose();
                }
            }
            // Only an empty table aborts; a partial load still returns a result.
            if (!(table.Rows.Count > 0))
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            try
            {
                // The account row's amount is the signed sum of all rows, e.g. a 100 credit and a
                // 30 debit give 70.
                double amount = table.Rows.Cast<DataRow>().Select(x => Conversions.ToDouble(x["Amount"])).Sum();
                DataRow newAccount = accounts.NewRow();
                // Values are positional, so their order must match the accounts table's column
                // order; defAccount fills the first two.
                newAccount.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", currency, amount, 1 };
                accounts.Rows.Add(newAccount);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                if (errors.ContainsKey(e.Message))
                {
                    errors[e.Message] = errors[e.Message] + 1;
                }
                else
                {
                    errors.Add(e.Message, 1);
                }
                ProjectData.ClearProjectError();
            }
            // Only the default view is sorted; the rows themselves keep the order they had in the
            // file.
            table.DefaultView.Sort = "Date, FITID ASC";
            progress.Text = "Ready ...";
            // Each distinct message appears once, followed by its count in parentheses.
            if (errors.Count > 0)
            {
                StringBuilder e = new StringBuilder();
                Array.ForEach(errors.Keys.ToArray(), x => e.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                MessageBox.Show(e.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                e.Length = 0;
            }
            // Values from the column at position 1 are sorted so that the first and last give the
            // start and end of the range; the table is non-empty here.
            List<DateTime> dRange = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
            // Currencies are gathered from non-null Currency cells; more than one distinct value
            // sets multiCurrency.
            string[] acCur = table.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList().Distinct().ToArray();
            // acType is always "CR" and accountNumber always null; priCur echoes the currency
            // argument.
            return new Dictionary<string, object>()
            {
                { "startDate", dRange.First() },
                { "endDate", dRange.Last() },
                { "acType", "CR" },
                { "multiCurrency", acCur.Count() > 1 },
                { "priCur", currency },
                { "accountNumber", null }
            };
        }

        /// <summary>
        /// Builds a text-only toolbar button labelled for this format; args must hold "version",
        /// which is stored in Tag as a string. AutoSize is off so the fixed 140 by 35 size is kept.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "MINEVEL (US)",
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
