/*
 * Reads a comma-separated statement export into a caller-supplied transaction DataTable and a
 * one-row accounts table, then returns the statement period and account details in a dictionary.
 * LoadFile takes every input from the args dictionary, including the tables, the balances
 * dictionary and the status label, and changes them in place. Lines that throw while parsing are
 * skipped, counted by exception message and shown together once the read is done. GetButton builds
 * the toolbar entry, whose Tag carries the caller's version string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace StanChartSG
{
    public class StanChartSG : IBasicInterface
    {
        /// <summary>
        /// Returns null, after writing to the status label, when no transaction row was parsed.
        /// Every args key read below must exist, or a KeyNotFoundException is thrown before any
        /// parsing.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var result = new Dictionary<string, object>();

            // 1. Extract arguments
            var table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            var accounts = (DataTable)args["accounts"];
            // These two values are only fallbacks and are replaced when an "Account Name" block is
            // read.
            string defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];

            // 2. Local variables
            var fieldMap = new Dictionary<string, int>
            {
                ["Date"] = 0,
                ["Amount"] = 4,
                ["Memo"] = 5,
                ["Payee1"] = 7,
                ["Payee"] = 9,
                ["DRCR"] = 3
            };
            // Counts transactions per date so that each one gets a per-day sequence number in its
            // FITID.
            var dividList = new Dictionary<DateTime, int>();
            DataRow row = null;
            string[] fields = null;
            DateTime tNumber = DateTime.MinValue;
            // Keyed by exception message, so the same failure on many lines collapses into one
            // entry with a count.
            var Errors = new Dictionary<string, int>();

            // 3. Clear tables and prepare
            table.Rows.Clear();
            // Both tables are emptied so each load replaces what was there before, but balances
            // keeps its existing entries.
            accounts.Rows.Clear();
            var ListDates = new List<DateTime>();

            // 4. Parse file using Microsoft.VisualBasic.FileIO.TextFieldParser
            using (TextFieldParser fileReader = new TextFieldParser(filePath))
            {
                // Quoted fields may hold commas, for example inside a memo, without being split.
                fileReader.HasFieldsEnclosedInQuotes = true;
                fileReader.Delimiters = new[] { "," };

                while (!fileReader.EndOfData)
                {
                    try
                    {
                        fields = fileReader.ReadFields();

                        // Skip empty lines
                        if (string.IsNullOrEmpty(fields[0].Trim()))
                            continue;

                        // Process statement period if not already found
                        if (ListDates.Count == 0)
                        {
                            // The first non-empty line's second field holds the period as "start
                            // To end"; DateTime.Parse uses the current culture. This is retried on
                            // later lines until at least one date has been added.
                            var statementDates = fields[1].Replace("To", "|").Split('|');
                            Array.ForEach(statementDates, delegate (string x) { ListDates.Add(DateTime.Parse(x.Trim())); });
                        }

                        // Account Data row
                        if (fields[0] == "Account Name")
                        {
                            // The values sit on the line after the header: account, currency and
                            // balance. Only the first space-separated token of the balance is
                            // parsed, so "1234.56 CR" gives 1234.56. A currency already present in
                            // balances makes Add throw, and the catch below counts it.
                            fields = fileReader.ReadFields();
                            defAccount = fields[1].Trim();
                            balances.Add(fields[2].Trim(), double.Parse(fields[3].Split(' ').First().Trim()));
                            currency = fields[2].Trim();
                        }
                        // Look for a date in column: Date
                        else if (DateTime.TryParseExact(fields[0].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out tNumber))
                        {
                            row = table.NewRow();
                            row["Date"] = tNumber;
                            row["Memo"] = fields[1].Trim().Replace("  ", " ");
                            row["Amount"] = string.IsNullOrEmpty(fields[3].Trim()) ? Conversions.ToDouble(fields[4]) * -1 : Conversions.ToDouble(fields[3]) * 1;
                            row["Currency"] = fields[2].Trim();
                            row["Account"] = defAccount;
                            row["TRNTYPE"] = (Conversions.ToDouble(row["Amount"]) > 0) ? "CREDIT" : "DEBIT";

                            if (dividList.ContainsKey(tNumber))
                                dividList[tNumber] += 1;
                            else
                                dividList.Add(tNumber, 1);
                            // The third row on a date gets "FITID", then that date as yyyyMMdd,
                            // then "003". IDs therefore depend on the order of the file.
                            row["FITID"] = "FITID" + Conversions.ToDate(tNumber).ToString("yyyyMMdd") + dividList[tNumber].ToString("D3");

                            // Memo keywords override CREDIT/DEBIT, and the later checks win, so a
                            // memo holding both an interest phrase and a transfer phrase ends as
                            // XFER.
                            if (!Convert.IsDBNull(row["Memo"]))
                            {
                                if (Conversions.ToString(row["Memo"]).Contains("CREDIT INTEREST"))
                                    row["TRNTYPE"] = "INT";
                                if (Conversions.ToString(row["Memo"]).Contains("BONUS INTEREST"))
                                    row["TRNTYPE"] = "INT";
                                if (Conversions.ToString(row["Memo"]).Contains("ONLINE FUND TRANSFER"))
                                    row["TRNTYPE"] = "XFER";
                                if (Conversions.ToString(row["Memo"]).Contains("TRANSFER WITHDRAWAL"))
                                    row["TRNTYPE"] = "XFER";
                            }

                            table.Rows.Add(row);
                        }

                    }
                    catch (Exception ex)
                    {
                        if (Errors.ContainsKey(ex.Message))
                            Errors[ex.Message] += 1;
                        else
                            Errors.Add(ex.Message, 1);
                    }
                }
            }

            // 5. Post-parse actions
            if (table.Rows.Count == 0)
            {
                // Callers must handle the null result.
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            else
            {
                // Only the DefaultView is sorted; table.Rows stays in file order.
                table.DefaultView.Sort = "Date, FITID ASC";
                var accountRow = accounts.NewRow();
                // Values must follow the accounts column order. balances[currency] throws, outside
                // the try, if that currency was never added.
                accountRow.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", currency, balances[currency] };
                accounts.Rows.Add(accountRow);
                progress.Text = "Ready ...";

                // Error reporting
                if (Errors.Count > 0)
                {
                    var errorMsg = new StringBuilder();
                    // Each line reads as the message, followed by its count in parentheses.
                    Array.ForEach(Errors.Keys.ToArray(), x => errorMsg.Append(x + " (" + Errors[x] + ")\r\n"));
                    MessageBox.Show(errorMsg.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    errorMsg.Length = 0;
                }

                // If no period dates were parsed, First throws InvalidOperationException. If only
                // one date was parsed, the start and end dates are the same.
                result.Add("startDate", ListDates.First());
                result.Add("endDate", ListDates.Last());
                result.Add("acType", "CR");
                result.Add("multiCurrency", false);
                result.Add("accountNumber", defAccount);
                result.Add("balances", balances);

                return result;
            }
        }

        /// <summary>
        /// Requires a "version" key. AutoSize is off so that the fixed 140×35 size holds.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Stan Chart (SG)",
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
