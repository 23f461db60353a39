/*
 * Imports a comma-separated statement into the caller's transaction table and adds one account row
 * for it. LoadFile reads all its inputs from the argument dictionary, clears the supplied
 * transaction and account tables, and parses the file line by line, skipping lines whose first
 * field is not a date. Exceptions are counted by message and shown in one dialog after parsing
 * rather than stopping the import. GetButton builds the toolbar entry that carries the caller's
 * version.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;
using System.IO;
using System.Globalization;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace SallieMae
{
    public class SallieMae : IBasicInterface
    {

        public SallieMae()
        {
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var err = new Dictionary<string, int>();
            DataTable cTable = (DataTable)args["table"];
            string fileName = Conversions.ToString(args["filePath"]);
            string priCur = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel prog = (ToolStripStatusLabel)args["progress"];
            var transNumbering = new Dictionary<DateTime, int>();
            DataTable payees = (DataTable)args["payeeTable"];
            string dateFormat = Conversions.ToString(args["dateFormat"]);

            cTable.Rows.Clear();
            accounts.Rows.Clear();
            string[] currentRow;
            DataRow nR = null;
            var postingDate = DateTime.MinValue;
            err = new Dictionary<string, int>();
            var provider = CultureInfo.CreateSpecificCulture("en-US");
            // Sentinel meaning no closing balance has been read yet; it is compared by exact
            // equality below.
            var closingBalance = -99999999.0;
            cTable.Columns["Account"].DefaultValue = defAccount;
            cTable.Columns["Currency"].DefaultValue = priCur;
            TextFieldParser parser;
            using (parser = new TextFieldParser(fileName, System.Text.Encoding.Default))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };

                while (!parser.EndOfData)
                {
                    try
                    {
                        currentRow = parser.ReadFields();
                        // With "Default", both one- and two-digit day forms are accepted; header
                        // lines fail here and are skipped.
                        if (DateTime.TryParseExact(currentRow[0].Trim(), dateFormat == "Default" ? new[] { "M/dd/yyyy", "M/d/yyyy" } : new[] { dateFormat }, CultureInfo.InvariantCulture, DateTimeStyles.None, out postingDate))
                        {
                            // Per-date counter so that several transactions on one day get
                            // distinct FITIDs.
                            if (transNumbering.ContainsKey(postingDate)) transNumbering[postingDate] += 1; else transNumbering.Add(postingDate, 1);
                            nR = cTable.NewRow();
                            nR["Date"] = postingDate;
                            // FITID joins the literal FITID, the date as yyyyMMdd and the counter
                            // padded to three digits, so the second row of a day ends in 002.
                            nR["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(postingDate, "yyyyMMdd"), transNumbering[postingDate]);
                            // Currency style with en-US accepts a dollar sign, thousands
                            // separators and parentheses for negatives, so ($12.50) gives -12.50;
                            // a zero amount counts as CREDIT.
                            nR["Amount"] = double.Parse(currentRow[4].Trim(), NumberStyles.Currency, provider);
                            nR["TRNTYPE"] = Conversions.ToDouble(nR["Amount"]) < 0 ? "DEBIT" : "CREDIT";
                            nR["Memo"] = currentRow[1].Trim();

                            // Reference comes from the fourth field only when the line has exactly
                            // six fields.
                            if (currentRow.Length == 6 && !string.IsNullOrEmpty(currentRow[3].Trim()))
                                nR["Reference"] = currentRow[3].Trim();
                            // Only the first non-empty balance field is kept as the closing
                            // balance.
                            if (closingBalance == -99999999.0 && !string.IsNullOrEmpty(currentRow[5].Trim()))
                                closingBalance = double.Parse(currentRow[5].Trim(), NumberStyles.Currency, provider);

                            cTable.Rows.Add(nR);
                        }
                    }
                    catch (Exception ex)
                    {

                        // Identical messages are merged with a count, so one repeated error yields
                        // one dialog line.
                        if (err.ContainsKey(ex.Message)) err[ex.Message]++;
                        else err.Add(ex.Message, 1);
                    }
                }
            }
            if (cTable.Rows.Count == 0)
            {
                prog.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            try
            {
                // Both the account identifier and name take the default account; without a balance
                // field, the balance is the sum of all amounts, e.g. 100 and -40 give 60.
                accounts.Rows.Add(new object[] { defAccount, defAccount, "Current / Checking", priCur, closingBalance != -99999999.0 ? closingBalance : cTable.Rows.Cast<object>().Select(x => (DataRow)x).Sum(x => Conversions.ToDouble(x["Amount"])), 1 });
            }
            catch (Exception ex)
            {
                if (err.ContainsKey(ex.Message)) err[ex.Message]++;
                else err.Add(ex.Message, 1);
            }
            // FITID as a tiebreaker keeps same-day rows in file order, since the counter grows
            // with each line.
            cTable.DefaultView.Sort = "Date, FITID ASC";
            prog.Text = "Ready ...";

            if (err.Count > 0)
            {
                var sb = new StringBuilder();
                Array.ForEach(err.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(err[x]) + ")\r\n"));
                MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error);
                sb.Length = 0;
            }

            // Sorted values from column index 1 supply the first and last dates of the statement
            // period.
            var dates = cTable.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
            // multiCurrency is true only if more than one distinct non-null currency value appears
            // across the rows.
            var curs = cTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList().Distinct().ToArray();

            return new Dictionary<string, object>() {
                { "startDate", dates.First() },
                { "endDate" ,dates.Last() },
                { "acType","CR" },
                { "multiCurrency",curs.Count() > 1 },
                { "priCur",priCur},
                { "accountNumber",null},
            };
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            var ver = Conversions.ToString(args["version"]);
            // Version goes in Tag; the fixed 140 by 35 size applies because AutoSize is off.
            return new ToolStripButton()
            {
                Text = "Sallie Mae (US)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = ver,
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
