/*
 * Reads a comma-separated card statement with date, description, amount and account number columns
 * into a caller-supplied transaction table. It also builds an accounts table and a payee list from
 * that data. LoadFile takes every table and setting from its argument dictionary, clears the
 * transaction and account tables, and parses each dated row. It then passes the distinct payee
 * names of debits to AddPayess, totals each account, sorts the view, and returns the date range
 * and account type. GetButton supplies this loader's toolbar entry.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Qantas
{
    public class Qantas : IBasicInterface
    {

        /// <summary>
        /// Matches at most the first 32 characters of a string, stopping early at a line break;
        /// since zero characters also match, Match always succeeds, giving an empty value for an
        /// empty name.
        /// </summary>
        readonly Regex limit_32;

        public Qantas()
        {

            limit_32 = new Regex(".{0,32}");
        }

        /// <summary>
        /// Returns null, with an error in the status label, when no row could be read; otherwise
        /// returns the earliest and latest transaction dates plus fixed account details.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var dict_err = new Dictionary<string, int>();

            var dict_ret = new Dictionary<string, object>();

            DataTable thetable = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string dcCurrency = Conversions.ToString(args["currency"]);
            DataTable dc_accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];

            // Counts transactions per date so each gets a distinct FITID within its day.
            var dict_fitid = new Dictionary<DateTime, int>();

            DataTable payee = (DataTable)args["payeeTable"];

            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // Both tables are emptied first, so each call replaces the previous load rather than
            // adding to it.
            thetable.Rows.Clear();
            dc_accounts.Rows.Clear();

            string[] Row = null;
            DataRow row;
            DateTime dt = DateTime.MinValue;

            List<string> names = new List<string>();

            string payee_name = null;

            using (var parser1 = new TextFieldParser(filePath, Encoding.UTF8))
            {
                parser1.HasFieldsEnclosedInQuotes = true;
                parser1.Delimiters = new string[] { "," };

                while (!parser1.EndOfData)
                {
                    // from Date,Description,Amount,Account Number

                    Row = parser1.ReadFields();

                    // Rows whose first field is not a date in either form, such as a header line,
                    // are skipped without error; the dash form is tried before the slash form.
                    if (DateTime.TryParseExact(Row[0].Trim(), "yyyy-M-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out dt) || DateTime.TryParseExact(Row[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out dt))
                    {
                        // Any failure in a row, such as fewer than four fields or an unparsable
                        // amount, silently drops just that row.
                        try
                        {
                            if (dict_fitid.ContainsKey(dt))
                            {
                                dict_fitid[dt] += 1;
                            }
                            else
                            {
                                dict_fitid.Add(dt, 1);
                            }

                            row = thetable.NewRow();
                            row["Date"] = dt;
                            // The ID is the date as yyyyMMdd plus a three-digit count for that
                            // date, so the second row on one day ends in 002.
                            row["FITID"] = "FITID" + Strings.Format(dt, "yyyyMMdd") + dict_fitid[dt].ToString("D3");

                            // Short account numbers are padded with asterisks to nine characters,
                            // e.g. 1234 becomes *****1234.
                            row["Account"] = Row[3].Trim().PadLeft(9, '*');

                            row["Memo"] = Regex.Replace(Row[1].Trim(), @"\s+", " ").Trim();

                            // The en-GB number rules treat a period as the decimal point and
                            // commas as thousands separators.
                            row["Amount"] = decimal.Parse(Row[2].Trim(), CultureInfo.GetCultureInfo("en-GB"));

                            // A zero amount counts as a debit.
                            row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0M ? "CREDIT" : "DEBIT";

                            if (Conversions.ToDecimal(row["Amount"]) < 0M)
                            {
                                // For debits the payee is the text before the first pair of spaces
                                // in the description, with inner whitespace collapsed.
                                payee_name = Regex.Replace(Regex.Split(Row[1].Trim(), "  ").First().Trim(), @"\s+", " ").Trim();
                                if (!string.IsNullOrEmpty(payee_name))
                                {
                                    row["Payee"] = payee_name;
                                    if (!names.Contains(payee_name))
                                    {
                                        names.Add(payee_name);
                                    }
                                }
                            }

                            thetable.Rows.Add(row);
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception ex21 = ex;
                            ProjectData.ClearProjectError();
                        }
                    }

                }

                // Names here are already unique; AddPayess adds only those the payee table lacks.
                if (names.Count > 0)
                {
                    AddPayess(names.Distinct().ToArray(), ref payee);
                }
            }


            if (thetable.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }

            // Each distinct account number, padded as stored, gets one account row.
            var accounts = thetable.Rows.Cast<DataRow>().Select(x => x).Select(x => Conversions.ToString(x["Account"])).Distinct();

            foreach (string account in accounts)
            {
                try
                {
                    DataRow dr_account = dc_accounts.NewRow();
                    // Columns are filled by position: the account number twice, the type, the
                    // currency, the sum of all that account's amounts as its balance, then 1.
                    dr_account.ItemArray = new object[] { account,
                                                               account,
                                                               "Credit Card",
                                                               dcCurrency, thetable.Rows.Cast<DataRow>().Select(x => x).Where(q => Conversions.ToString(q["Account"]).Equals(account)).Select(q => Conversions.ToDecimal(q["Amount"])).Sum(),
                                                               1
                                                             };
                    dc_accounts.Rows.Add(dr_account);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;

                    // Failures are grouped by message with a count, so the box lists each distinct
                    // error once.
                    if (dict_err.ContainsKey(ex2.Message))
                    {
                        dict_err[ex2.Message] += 1;
                    }
                    else
                    {
                        dict_err.Add(ex2.Message, 1);
                    }
                    ProjectData.ClearProjectError();
                }

            }

            // FITID breaks ties between rows on the same date, and its zero-padded count keeps the
            // text order numeric.
            thetable.DefaultView.Sort = "Date, FITID ASC";
            progress.Text = "Ready ...";

            if (dict_err.Count > 0)
            {
                StringBuilder err_message = new StringBuilder();
                Array.ForEach(dict_err.Keys.ToArray(), x => err_message.Append(x + " (" + Conversions.ToString(dict_err[x]) + ")" + "\r\n"));
                MessageBox.Show(err_message.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                err_message.Length = 0;
            }


            // Reads the date by column position 1, so the table's second column must hold Date;
            // the sorted list gives the range returned below.
            List<DateTime> dates = thetable.Rows.Cast<DataRow>().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();

            // This method never writes Currency, so only values already present in the table can
            // make multiCurrency true.
            var currencies = thetable.Rows.Cast<DataRow>().Where(x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(x["Currency"]))).Select(x => Conversions.ToString(x["Currency"])).ToList().Distinct().ToArray();

           // acType is fixed to CC and no single account number is returned; per-account data sits
           // in the accounts table.
           return dict_ret = new Dictionary<string, object> {{ "startDate", dates.First() },
                                    { "endDate", dates.Last() },
                                                          { "acType", "CC" },
                                                          { "multiCurrency", currencies.Count() > 1 },
                                                          { "priCur", dcCurrency },
                                                          { "accountNumber", null }
                                                         };

        }

        /// <summary>
        /// Builds a fixed 140 by 35 text-only button, keeping the version string from args in its
        /// Tag.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Qantas Money (AU)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Appends to the payee table, in place, each name it does not already hold, cut to 32
        /// characters.
        /// </summary>
        private void AddPayess(string[] names, ref DataTable thetable)
        {

            // Names are compared as they are stored, cut to 32 characters.
            var pnames = thetable.Rows.Cast<DataRow>().Select(x => Conversions.ToString(x["NAME"])).ToList();

            foreach (string name in names)
            {
                try
                {
                    // Trimming before cutting means leading spaces don't use up the 32 characters.
                    string payeeName = limit_32.Match(name.Trim()).Value;
                    if (!pnames.Contains(payeeName))
                    {
                        DataRow dr_payee = thetable.NewRow();
                        dr_payee["NAME"] = payeeName;
                        thetable.Rows.Add(dr_payee);
                    }
                }
                catch (Exception ex)
                {
                    // A failing name is skipped and the remaining names are still processed.
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    ProjectData.ClearProjectError();
                }
                pnames.Add(name);
            }
        }

    }

}
