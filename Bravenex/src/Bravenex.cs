/*
 * Imports a comma-separated credit card statement into a caller-supplied transaction table, then
 * derives one account row per distinct account value and returns the statement's date range. The
 * host passes every input and output through a string-keyed dictionary: the tables are filled in
 * place, and the returned dictionary carries summary values. Per-line failures do not stop the
 * import. Each exception message is counted in one dictionary and shown to the user in a single
 * box at the end. GetButton supplies the toolbar button the host shows for this importer, and both
 * methods implement IBasicInterface.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using Bravenex;

namespace Bravenex
{
    /// <summary>
    /// Stateless importer: every value LoadFile uses lives in locals, so one instance can serve
    /// repeated loads.
    /// </summary>
    public class Bravenex : IBasicInterface
    {
        public Bravenex()
        {
        }

        /// <summary>
        /// Requires the keys table, filePath, currency, accounts, defAccount, progress and
        /// payeeTable; a missing key throws before any work. Returns null when no row was imported;
        /// otherwise returns startDate, endDate, acType "CC", multiCurrency false and a null
        /// accountNumber.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // Counts transactions per calendar day (key yyyyMMdd) so FITIDs stay distinct within a
            // day.
            Dictionary<string, int> fitid = new Dictionary<string, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            // Both output tables are emptied first, so each load replaces earlier results instead
            // of appending.
            table.Rows.Clear();
            accounts.Rows.Clear();
            string[] arrLine = null;
            DataRow dr = null;
            DateTime txDt = DateTime.MinValue;
            // Maps an exception message to how many times it occurred, so repeated failures show
            // once with a count.
            Dictionary<string, int> errors = new Dictionary<string, int>();
            List<string> newPayee = new List<string>();
            List<string> knownFlags = new List<string>();
            // Button2 makes No the default, so pressing Enter keeps the signs as they are in the
            // file.
            bool flipValues = MessageBox.Show("Do you wissh to change signing of values?", "Flip values", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes;
            // Reads the file as Windows-1252 text, split on commas, with quoted fields allowed to
            // contain commas.
            using (TextFieldParser parser = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };
                string dateString;
                decimal txAmt;

                while (!parser.EndOfData)
                {
                    try
                    {
                        // On the first line the header is consumed with ReadLine, so the following
                        // ReadFields returns the first data row.
                        if (parser.LineNumber == 1L)
                        {
                            arrLine = new string[] { parser.ReadLine() };
                        }

                        arrLine = parser.ReadFields();
                        if (arrLine.Count() >= 4)
                        {
                            // With four or more fields, fields 2 and 3 are joined as date and
                            // time; otherwise only field 2 is used.
                            dateString = string.Format("{0} {1}", arrLine[2].Trim(), arrLine[3].Trim());
                        }
                        else
                        {
                            dateString = arrLine[2].Trim();
                        }

                        // Tries the exact US pattern "MM/dd/yyyy hh:mm tt" first, then falls back
                        // to the current culture's parsing; a line matching neither is skipped
                        // without being counted as an error.
                        if (DateTime.TryParseExact(dateString, new string[] { "MM/dd/yyyy hh:mm tt" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out txDt) || DateTime.TryParse(dateString, out txDt))
                        {
                            try
                            {
                                txAmt = default;
                                // NumberStyles.Any accepts currency symbols, thousands separators
                                // and parentheses. A field with fewer than five columns throws
                                // here and only that message is counted. With flipping on, 12.50
                                // becomes -12.50.
                                txAmt = decimal.Parse(arrLine[4].Trim().Trim(), NumberStyles.Any) * (flipValues ? (-1m) : 1m);
                                if (fitid.ContainsKey(txDt.ToString("yyyyMMdd")))
                                {
                                    fitid[txDt.ToString("yyyyMMdd")]++;
                                }
                                else
                                {
                                    fitid.Add(txDt.ToString("yyyyMMdd"), 1);
                                }

                                dr = table.NewRow();
                                dr["Date"] = txDt;
                                dr["Memo"] = string.Format("{0} - {1}", arrLine[0].Trim(), arrLine[1].Trim());
                                dr["Payee"] = arrLine[0].Trim();
                                dr["Account"] = arrLine[1].Trim();
                                // FITID is "FITID", the day as yyyyMMdd and the per-day counter
                                // padded to three digits, so the third transaction of a day ends
                                // in "003".
                                dr["FITID"] = "FITID" + Strings.Format(txDt, "yyyyMMdd") + fitid[txDt.ToString("yyyyMMdd")].ToString("D3");
                                dr["Amount"] = txAmt;
                                // Positive amounts are CREDIT; zero and negative amounts are
                                // DEBIT.
                                dr["TRNTYPE"] = Conversions.ToDecimal(dr["Amount"]) > 0m ? "CREDIT" : "DEBIT";
                            }
                            catch (Exception exParam)
                            {
                                // Sets and then clears the Visual Basic runtime's error state
                                // around the handler; the message is tallied the same way in every
                                // catch below.
                                ProjectData.SetProjectError(exParam);
                                Exception exp = exParam;
                                if (errors.ContainsKey(exp.Message))
                                {
                                    errors[exp.Message]++;
                                }
                                else
                                {
                                    errors.Add(exp.Message, 1);
                                }

                                ProjectData.ClearProjectError();
                            }

                            try
                            {
                                // Rows whose amount is zero are left out of the table.
                                if (Conversions.ToDecimal(dr["Amount"]) != 0m)
                                {
                                    table.Rows.Add(dr);
                                }
                            }
                            catch (Exception exParam2)
                            {
                                ProjectData.SetProjectError(exParam2);
                                Exception exp = exParam2;
                                if (errors.ContainsKey(exp.Message))
                                {
                                    errors[exp.Message]++;
                                }
                                else
                                {
                                    errors.Add(exp.Message, 1);
                                }

                                ProjectData.ClearProjectError();
                            }
                        }
                    }
                    catch (Exception exParam3)
                    {
                        ProjectData.SetProjectError(exParam3);
                        Exception exp = exParam3;
                        if (errors.ContainsKey(exp.Message))
                        {
                            errors[exp.Message]++;
                        }
                        else
                        {
                            errors.Add(exp.Message, 1);
                        }

                        ProjectData.ClearProjectError();
                    }
                }
            }
            
            // The error tally is not shown on this path; only the status label reports the
            // failure.
            if (table.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            else
            {
                try
                {
                    if (knownFlags.Count > 0)
                    {
                        MessageBox.Show(
                            string.Join(
                                "\r\n",
                                new string[] { "The following flags on transactions are not known.", "Please send file sample to: support@converter.example" }
                                .Union(knownFlags.Distinct().ToArray())
                                ),
                            "Unknown transaction flags",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Asterisk
                            );
                    }
                }
                catch (Exception exParam)
                {
                    ProjectData.SetProjectError(exParam);
                    Exception exp = exParam;
                    ProjectData.ClearProjectError();
                }

                try
                {
                    // Groups rows by their Account value and sums Amount for each group.
                    foreach (var acct in table.Rows.Cast<object>().Select((object x) => ((DataRow)x)["Account"]).Distinct().ToArray())
                    {
                        decimal sum2 = 0m;
                        sum2 = table.Rows.Cast<object>().Where((object x) => ((DataRow)x)["Account"].Equals(acct)).Select((object x) => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum();
                        DataRow row = accounts.NewRow();
                        // The six values must match the accounts table's column order: the account
                        // appears as both first and second value, followed by type, currency, the
                        // sum as text and the constant 1.
                        row.ItemArray = new object[6] { acct, acct, "Credit Card", currency, sum2.ToString(), 1 };
                        accounts.Rows.Add(row);
                    }
                }
                catch (Exception exParam4)
                {
                    ProjectData.SetProjectError(exParam4);
                    Exception exp = exParam4;
                    if (errors.ContainsKey(exp.Message))
                    {
                        errors[exp.Message]++;
                    }
                    else
                    {
                        errors.Add(exp.Message, 1);
                    }

                    ProjectData.ClearProjectError();
                }

                if (newPayee.Count > 0)
                {
                    new Regex(".{0,32}");
                    RegionInfo regionInfo = new RegionInfo(CultureInfo.CurrentUICulture.Name);
                    foreach (string t in newPayee)
                    {
                        try
                        {
                            if (string.IsNullOrEmpty(t))
                            {
                                continue;
                            }

                            // Only the part before the first '|' is compared with existing NAME
                            // values, but the full string is stored as the new NAME.
                            if (!payeeTable.Rows.Cast<object>()
                                .Select((object x) => Conversions.ToString(((DataRow)x)["NAME"]))
                                .ToList()
                                .Contains(t.Split(new char[] { '|' }).First()))
                            {
                                DataRow r = payeeTable.NewRow();
                                r["NAME"] = t;
                                r["ADDR1"] = "N/A";
                                // Country is the three-letter ISO region code of the current UI
                                // culture, for example "CAN" for en-CA.
                                r["COUNTRY"] = regionInfo.ThreeLetterISORegionName;
                                payeeTable.Rows.Add(r);
                            }
                        }
                        catch (Exception exParam)
                        {
                            ProjectData.SetProjectError(exParam);
                            Exception exp = exParam;
                            if (errors.ContainsKey(exp.Message))
                            {
                                errors[exp.Message]++;
                            }
                            else
                            {
                                errors.Add(exp.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }

                    regionInfo = null;
                }

                // Sorting the default view by Date and then FITID keeps same-day rows in counter
                // order without reordering the underlying rows.
                table.DefaultView.Sort = "Date, FITID ASC";
                progress.Text = "Ready ...";
                if (errors.Count > 0)
                {
                    StringBuilder msg = new StringBuilder();
                    // Each distinct message appears on its own line as "message (count)".
                    Array.ForEach(errors.Keys.ToArray(), (string x) => { msg.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"); });

                    MessageBox.Show(msg.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    msg.Length = 0;
                }

                // Values in column index 1 are converted to dates and sorted, so the first and
                // last give the range returned as startDate and endDate.
                List<DateTime> qryDt = table.Rows.Cast<object>().Select((object x) => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q).ToList();
                return new Dictionary<string, object>
                {
                    { "startDate", qryDt.First() },
                    { "endDate", qryDt.Last() },
                    { "acType", "CC" },
                    { "multiCurrency", false },
                    { "accountNumber", null }
                };
            }
        }

        /// <summary>
        /// Only args["version"] is read; it becomes the button's Tag as a string.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // AutoSize is false, so the button keeps its fixed 140 by 35 size whatever the text
            // length.
            return new ToolStripButton
            {
                Text = "Bravenex Master Card (CA)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
    /// <summary>
    /// Contract shared by importers: GetButton gives the host a toolbar entry and LoadFile fills
    /// the tables the host passes in through the argument dictionary.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
