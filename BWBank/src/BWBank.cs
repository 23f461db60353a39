/*
 * Imports a delimited bank statement export into DataTables supplied by the caller and reports the
 * date range and currency back in a dictionary. LoadFile first asks DetectDelimiter to choose
 * comma, tab or semicolon by reading the whole file. It then parses each line into a transaction
 * row, derives one account row per account and currency from those rows, and appends new payee
 * names to the payee table. Failures are tallied per message and shown together in one message box
 * instead of stopping the import. GetButton builds the toolbar button for this importer.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;
using System.Globalization;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;

namespace BWBank
{
    /// <summary>
    /// Holds no fields, so every call works only on the tables and values passed in args.
    /// </summary>
    public class BWBank : IBasicInterface
    {
        public BWBank()
        {
        }

        /// <summary>
        /// Expects args to hold the keys table, filePath, currency, accounts, defAccount, progress,
        /// payeeTable and balances; a missing key throws before any parsing starts. The transaction
        /// and account tables are cleared first, so each call replaces their earlier contents,
        /// while the payee table is only appended to. Returns null when no row parsed, otherwise
        /// the summary dictionary built at the end.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable transactionTable = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accountTable = (DataTable)args["accounts"];
            Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // Counts rows per date so each row gets a per-day sequence number in its FITID.
            Dictionary<DateTime, int> fitidCounters = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            _ = (Dictionary<string, double>)args["balances"];
            transactionTable.Rows.Clear();
            accountTable.Rows.Clear();
            string[] fields = null;
            DataRow transactionRow = null;
            DateTime date = DateTime.MinValue;
            // Maps each exception message to how often it occurred, so repeated failures of one
            // kind show as a single line with a count.
            Dictionary<string, int> failedRows = new Dictionary<string, int>();
            decimal accountBalance = -9999999999m;
            List<string> payees = new List<string>();
            CultureInfo germanCulture = CultureInfo.CreateSpecificCulture("de-DE");
            string[] payeeParts = null;
            // A match from the start returns at most the first 32 characters, which truncates
            // payee names; the memo pattern does the same at 255.
            Regex payeeShortener = new Regex(".{0,32}");
            Regex memoShortener = new Regex(".{0,255}");
            // Quoted fields keep delimiters inside them as text. The delimiter is found by a full
            // scan of the file before this parser reads it a second time.
            var textFieldParser = new TextFieldParser(filePath, System.Text.Encoding.Default)
            {
                HasFieldsEnclosedInQuotes = true,
                Delimiters = new[] { DetectDelimiter(filePath) }
            };
            try
            {
                while (!textFieldParser.EndOfData)
                {
                    try
                    {
                        fields = textFieldParser.ReadFields();
                        // A line whose third field parses as a date in none of the three tried
                        // forms (day.month.two-digit-year, then German, then current culture) is
                        // skipped with no error counted, which drops header and footer lines.
                        if (DateTime.TryParseExact(fields[2].Trim(), "dd.MM.yy", null, DateTimeStyles.None, out date) || DateTime.TryParse(fields[2].Trim(), germanCulture, DateTimeStyles.None, out date) || DateTime.TryParse(fields[2].Trim(), CultureInfo.CurrentCulture, DateTimeStyles.None, out date))
                        {
                            try
                            {
                                // The counter runs over the whole file, not per account: the first
                                // row of a day gets 001, the second 002.
                                if (fitidCounters.ContainsKey(date))
                                    fitidCounters[date]++;
                                else
                                    fitidCounters.Add(date, 1);
                                transactionRow = transactionTable.NewRow();
                                transactionRow["Date"] = date;
                                // For the third row dated on one day the ID is FITID, then the
                                // date as yyyyMMdd, then 003; D3 pads to three digits, but a
                                // thousandth row would get four.
                                transactionRow["FITID"] = "FITID" + Strings.Format(date, "yyyyMMdd") + fitidCounters[date].ToString("D3");
                                // German number format, so -1.234,56 reads as -1234.56. A parse
                                // failure or a line with fewer than 16 fields lands in the catch
                                // below, and the row is not added.
                                transactionRow["Amount"] = decimal.Parse(fields[14].Trim(), germanCulture);
                                // Zero counts as DEBIT; only a positive amount is CREDIT.
                                transactionRow["TRNTYPE"] = decimal.Compare(Conversions.ToDecimal(transactionRow["Amount"]), 0m) > 0 ? "CREDIT" : "DEBIT";
                                transactionRow["Currency"] = fields[15].Trim();
                                transactionRow["Account"] = fields[0].Trim();
                                // Prefers the ninth field, falls back to the eighth, and stores
                                // null when both are blank.
                                transactionRow["Reference"] = !string.IsNullOrEmpty(fields[8].Trim()) ? fields[8].Trim() : (!string.IsNullOrEmpty(fields[7].Trim()) ? fields[7].Trim() : null);
                                // Whitespace runs collapse to one space before truncation, so the
                                // 255-character limit applies to the normalized text.
                                transactionRow["Memo"] = memoShortener.Match(Regex.Replace(fields[4].Trim(), "\\s+", " ")).Value.Trim();
                                // For outgoing payments only the part of the twelfth field before
                                // the first double space is kept, cut to 32 characters and queued
                                // for the payee table. Incoming payments keep the whole field
                                // uncut, or the fourth field's type text when it is blank, and are
                                // not queued.
                                if (decimal.Compare(Conversions.ToDecimal(transactionRow["Amount"]), 0m) < 0 && !string.IsNullOrEmpty(fields[11].Trim()))
                                {
                                    payeeParts = fields[11].Trim().Contains("  ") ? fields[11].Trim().Split(new[] { "  " }, StringSplitOptions.None) : new[] { fields[11].Trim() };
                                    transactionRow["Payee"] = payeeShortener.Match(Regex.Replace(payeeParts.First().Trim(), "\\s+", " ")).Value.Trim();
                                    payees.Add(Conversions.ToString(transactionRow["Payee"]));
                                }
                                else
                                    transactionRow["Payee"] = !string.IsNullOrEmpty(fields[11].Trim()) ? fields[11].Trim() : fields[3].Trim();
                                // The type text overrides the sign-based type; a row matching
                                // neither text keeps CREDIT or DEBIT.
                                if (new[] { "ONLINE-UEBERWEISUNG", "UEBERTRAG" }.Contains(fields[3].Trim()))
                                    transactionRow["TRNTYPE"] = "XFER";
                                if (fields[3].Trim().Equals("DAUERAUFTRAG"))
                                    transactionRow["TRNTYPE"] = "REPEATPMT";
                                transactionTable.Rows.Add(transactionRow);
                            }
                            catch (Exception ex)
                            {
                                // The failing row is dropped and only its message is tallied; the
                                // loop goes on with the next line.
                                ProjectData.SetProjectError(ex);
                                if (failedRows.ContainsKey(ex.Message))
                                    failedRows[ex.Message]++;
                                else
                                    failedRows.Add(ex.Message, 1);
                                ProjectData.ClearProjectError();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Reached when ReadFields itself throws, for example on a malformed quoted
                        // line, which is then counted and skipped.
                        ProjectData.SetProjectError(ex);
                        if (failedRows.ContainsKey(ex.Message))
                            failedRows[ex.Message]++;
                        else
                            failedRows.Add(ex.Message, 1);
                        ProjectData.ClearProjectError();
                    }
                }
            }
            finally
            {
                if (textFieldParser != null)
                    ((IDisposable)textFieldParser).Dispose();
            }
            Dictionary<string, object> result;
            // With no parsed rows there are no dates to report, so null is returned, the status
            // label carries the error and the account table stays empty.
            if (transactionTable.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                result = null;
            }
            else
            {
                string[] currencies = transactionTable.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["Currency"])).Distinct().ToArray();
                // The currency argument is replaced only when every row shares one currency; with
                // mixed currencies the passed-in value becomes priCur.
                if (currencies.Count() == 1)
                    currency = currencies.First();
                string[] accounts = transactionTable.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["Account"])).Distinct().ToArray();
                try
                {
                    // One account row per distinct account and currency pair, with the balance
                    // being that pair's summed amounts from this file, stored as text. Accounts A
                    // and B, with B using two currencies, give three rows.
                    for (int i = 0; i < accounts.Length; i++)
                    {
                        string account = accounts[i];
                        string[] accountCurrencies = transactionTable.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(account)).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).Distinct().ToArray();
                        for (int j = 0; j < accountCurrencies.Length; j++)
                        {
                            var cur = accountCurrencies[j];
                            accountBalance = transactionTable.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(account) && ((DataRow)x)["Currency"].Equals(cur)).Select(x => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum();
                            DataRow accountRow = accountTable.NewRow();
                            // The six values are assigned by position, so they must match the
                            // column order of the caller's account table; a mismatch throws, ends
                            // the loop for every remaining account and is tallied.
                            accountRow.ItemArray = new object[6] { account, account, "Current / Checking", cur, Conversions.ToString(accountBalance), 1 };
                            accountTable.Rows.Add(accountRow);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    if (failedRows.ContainsKey(ex.Message))
                        failedRows[ex.Message]++;
                    else
                        failedRows.Add(ex.Message, 1);
                    ProjectData.ClearProjectError();
                }
                if (payees.Count > 0)
                {
                    foreach (string payee in payees)
                    {
                        try
                        {
                            // The NAME list is rebuilt for every payee, so names added earlier in
                            // this loop are seen and each name is added once even when many rows
                            // share it.
                            if (!string.IsNullOrEmpty(payee) && !payeeTable.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["NAME"])).ToList().Contains(payee))
                            {
                                DataRow payeeRow = payeeTable.NewRow();
                                payeeRow["NAME"] = payee;
                                payeeTable.Rows.Add(payeeRow);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            if (failedRows.ContainsKey(ex.Message))
                                failedRows[ex.Message]++;
                            else
                                failedRows.Add(ex.Message, 1);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                // Only the default view is sorted, by date then FITID; the rows themselves stay in
                // file order.
                transactionTable.DefaultView.Sort = "Date, FITID ASC";
                progress.Text = "Ready ...";
                if (failedRows.Count > 0)
                {
                    var sb = new System.Text.StringBuilder();
                    // Each distinct message becomes one line with its count in parentheses.
                    Array.ForEach(failedRows.Keys.ToArray(), delegate (string message)
                   {
                       sb.Append($"{message} ({failedRows[message]})\r\n");
                   });
                    MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    sb.Length = 0;
                }
                // Reads column index 1 by position, not by name; the first and last of the sorted
                // list become startDate and endDate.
                List<DateTime> dates = transactionTable.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q).ToList();
                // multiCurrency is true when more than one distinct non-null currency appears
                // among the rows.
                string[] definedCurrencies = transactionTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList().Distinct().ToArray();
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
                    definedCurrencies.Count() > 1
                },
                {
                    "priCur",
                    currency
                },
                {
                    "accountNumber",
                    null
                }
            };
            }
            return result;
        }

        /// <summary>
        /// Tag carries the version string from args; a missing version key throws.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "BW Bank (DE)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Returns the delimiter that gives the most fields summed over every line of the file. A
        /// line without a given delimiter still adds 1 for it, so only actual separators make a
        /// difference. For the single line a;b;c the sums are cm 1, tb 1, sc 3, and a semicolon is
        /// returned.
        /// </summary>
        private static string DetectDelimiter(string filepath)
        {
            Dictionary<string, int> fieldCounts = new Dictionary<string, int>
            {
                {  "cm",  0},
                {  "tb",  0},
                {  "sc",  0}
            };
            string line = null;
            using (var streamReader = new StreamReader(filepath))
            {
                while (!streamReader.EndOfStream)
                {
                    try
                    {
                        line = streamReader.ReadLine();
                        fieldCounts["cm"] += line.Split(',').Count();
                        fieldCounts["tb"] += line.Split(Conversions.ToCharArrayRankOne("\t")).Count();
                        fieldCounts["sc"] += line.Split(';').Count();
                    }
                    catch (Exception ex)
                    {
                        // A line that fails to read is ignored and the scan continues.
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            // Keeps the left pair only when its count is strictly larger, so a tie goes to the
            // pair enumerated later.
            string key = fieldCounts.Aggregate((KeyValuePair<string, int> l, KeyValuePair<string, int> r) => l.Value > r.Value ? l : r).Key;
            if (key.Equals("sc"))
                return ";";

            if (key.Equals("tb"))
                return "\t";

            // Comma is returned for the cm key and for anything else.
            return ",";
        }
    }
}
