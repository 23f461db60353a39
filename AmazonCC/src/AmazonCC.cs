/*
 * Reads a comma- or tab-delimited credit card statement into the caller's transaction DataTable
 * and adds one summary account row. LoadFile takes all inputs from the args dictionary and clears
 * both tables. It then looks for a header row starting with "Date" and converts each following row
 * whose first field parses as a day/month/year date. After loading it sorts the view, records the
 * account total and returns the date range. If nothing loaded but rows failed, it shows the error
 * counts and returns null. GetButton builds the toolbar button for this importer.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using Microsoft.VisualBasic.FileIO;
using System.Data;
using Microsoft.VisualBasic;
using System.Text.RegularExpressions;
using System.Globalization;
using System.Drawing;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;

namespace AmazonCC
{
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }

    public class AmazonCC : IBasicInterface
    {
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            Dictionary<string, int> Fn = new Dictionary<string, int>
            {
                ["Date"] = 0,
                ["Amount"] = 4,
                ["Memo"] = 5,
                ["Payee1"] = 7,
                ["Payee"] = 9,
                ["DRCR"] = 3
            };

            // Counts rows seen per date so each FITID gets a per-day sequence number.
            Dictionary<DateTime, int> dates = new Dictionary<DateTime, int>();
            string[] fields = null;
            DateTime date = DateTime.MinValue;

            // Maps each exception message to how many rows failed with it; shown only when no row
            // loads at all.
            Dictionary<string, int> t = new Dictionary<string, int>();

            // Clearing first means a load that finds nothing leaves both tables empty.
            table.Rows.Clear();
            accounts.Rows.Clear();

            var TextFieldParser = new TextFieldParser(filePath)
            {
                HasFieldsEnclosedInQuotes = true
            };
            TextFieldParser.SetDelimiters(new string[] { ",", "\t" });

            try
            {
                while (!TextFieldParser.EndOfData)
                {
                    fields = TextFieldParser.ReadFields();
                    // Rows before the header are ignored.
                    if (fields[0].Trim().Equals("Date"))
                    {
                        try
                        {
                            // A header field such as "Amount (GBP)" yields GBP; without
                            // parentheses the currency passed in stays.
                            var match = Regex.Match(fields[2].Trim(), @"\((.*?)\)", RegexOptions.Multiline);
                            currency = string.IsNullOrEmpty(match.Groups[1].Value) ? currency : match.Groups[1].Value;
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);

                            ProjectData.ClearProjectError();
                        }

                        dates = new Dictionary<DateTime, int>();
                        DataRow newRow = null;
                        string memo = null;
                        string Payee = null;

                        // This inner loop reads to the end of the file, so the outer loop never
                        // runs again. A later "Date" row fails the date parse and is skipped.
                        while (!TextFieldParser.EndOfData)
                        {
                            fields = TextFieldParser.ReadFields();
                            // Rows whose first field is not in day/month/year form are skipped
                            // silently and not counted in t.
                            if (DateTime.TryParseExact(fields[0].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                            {
                                try
                                {
                                    memo = fields[1].Trim();
                                    if (dates.ContainsKey(date))
                                    {
                                        dates[date] = checked(dates[date] + 1);
                                    }
                                    else
                                    {
                                        dates.Add(date, 1);
                                    }

                                    newRow = table.NewRow();

                                    // Built from the date stamp plus a three-digit counter, so the
                                    // second row on the same day ends in 002.
                                    newRow["FITID"] = $"FITID{Strings.Format(date, "yyyyMMddhhmmss")}{dates[date]:D3}";
                                    newRow["Date"] = date;
                                    // The statement's sign is flipped, so a charge of 10.00 is
                                    // stored as -10.00. NumberStyles.Any accepts currency symbols,
                                    // parentheses and thousands separators under the current
                                    // culture.
                                    newRow["Amount"] = decimal.Parse(fields[2].Trim(), NumberStyles.Any, null) * -1;
                                    // A zero amount counts as DEBIT.
                                    newRow["TRNTYPE"] = (Conversions.ToDecimal(newRow["Amount"]) > 0) ? "CREDIT" : "DEBIT";
                                    newRow["Currency"] = currency;
                                    // The payee is at most the first 23 characters of the raw
                                    // memo.
                                    Payee = (memo.Length >= 23) ? memo.Substring(0, 23).Trim() : memo;
                                    newRow["Memo"] = Regex.Replace(memo, @"\s+", " ");
                                    // Credits get no payee. With a '*' preceded by a space, the
                                    // text after it is kept, so "AB *XYZ" gives "XYZ". Otherwise
                                    // the text before it is kept, so "SHOP*ITEM" gives "SHOP".
                                    newRow["Payee"] = (Conversions.ToDecimal(newRow["Amount"]) > 0) ? null : ((Payee.Contains("*") ? ((Payee[checked(Payee.IndexOf('*') - 1)].Equals(' ')) ? Payee.Substring(checked(Payee.IndexOf('*') + 1)) : Payee.Substring(0, Payee.IndexOf('*'))) : Payee));

                                    table.Rows.Add(newRow);
                                }
                                catch (Exception ex2)
                                {
                                    // Any failure in this row drops the row and tallies its
                                    // message.
                                    ProjectData.SetProjectError(ex2);
                                    if (t.ContainsKey(ex2.Message))
                                    {
                                        t[ex2.Message] = checked(t[ex2.Message] + 1);
                                    }
                                    else
                                    {
                                        t.Add(ex2.Message, 1);
                                    }

                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }
                }
            }
            finally
            {
                TextFieldParser.Dispose();
            }

            if (table.Rows.Count > 0)
            {
                progress.Text = "Ready ... ";
                // Sorts by date, then by FITID, which keeps same-day rows in file order.
                table.DefaultView.Sort = "Date, FITID ASC";

                var account = accounts.NewRow();
                // Columns are the Account default twice, the type, the currency, and the sum of
                // all amounts. That sum is negative when charges exceed credits.
                account.ItemArray = new object[] { table.Columns["Account"].DefaultValue, table.Columns["Account"].DefaultValue, "Credit Card", currency, table.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Amount"])).Select(x => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum() };
                accounts.Rows.Add(account);

                GC.WaitForPendingFinalizers();
                GC.Collect();

                // The list cannot be empty here because every added row has a Date, so First and
                // Last are the earliest and latest dates.
                var rangeList = table.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Date"])).Select(x => Conversions.ToDate(((DataRow)x)["Date"])).OrderBy(q => q).ToList();

                return new Dictionary<string, object>
                {
                    ["startDate"] = rangeList.First(),
                    ["endDate"] = rangeList.Last(),
                    ["rates"] = null,
                    ["acType"] = "CC",
                    ["multiCurrency"] = false,
                    ["accountNumber"] = null
                };
            }
            else if (t.Count > 0)
            {
                StringBuilder r = new StringBuilder();
                // Each distinct message is listed with its count, for example "Input string was
                // not in a correct format. (3)".
                t.Keys.ToArray().ToList().ForEach(x => r.Append(x + " (" + Conversions.ToString(t[x]) + ")\r\n"));
                MessageBox.Show(r.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            // Also reached when the file had no header row or no dated rows, with no message
            // shown.
            return null;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // The fixed 140x35 size holds because AutoSize is off. Tag carries the caller's
            // version string.
            return new ToolStripButton
            {
                Text = "Amazon CC",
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
