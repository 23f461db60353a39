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
    public class BWBank : IBasicInterface
    {
        public BWBank()
        {
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable source = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string text = Conversions.ToString(args["currency"]);
            DataTable table = (DataTable)args["accounts"];
            Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<DateTime, int> dictionary = new Dictionary<DateTime, int>();
            DataTable dataTable = (DataTable)args["payeeTable"];
            _ = (Dictionary<string, double>)args["balances"];
            source.Rows.Clear();
            table.Rows.Clear();
            string[] array = null;
            DataRow dataRow = null;
            DateTime dateTime = DateTime.MinValue;
            Dictionary<string, int> failedRows = new Dictionary<string, int>();
            decimal accountBalance = -9999999999m;
            List<string> list = new List<string>();
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("de-DE");
            string[] array2 = null;
            Regex memoShortener = new Regex(".{0,32}");
            Regex regex = new Regex(".{0,255}");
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
                        array = textFieldParser.ReadFields();
                        // Column 2 is tried as dd.MM.yy first, then German culture, then the
                        // machine culture. Rows where none parse are skipped silently and are not
                        // counted as failures.
                        if (DateTime.TryParseExact(array[2].Trim(), "dd.MM.yy", null, DateTimeStyles.None, out dateTime) || DateTime.TryParse(array[2].Trim(), cultureInfo, DateTimeStyles.None, out dateTime) || DateTime.TryParse(array[2].Trim(), CultureInfo.CurrentCulture, DateTimeStyles.None, out dateTime))
                        {
                            try
                            {
                                // The per-day counter is bumped before the row is built, so a row
                                // that later fails still uses up a number and leaves a gap in that
                                // day's ids.
                                if (dictionary.ContainsKey(dateTime))
                                    dictionary[dateTime]++;
                                else
                                    dictionary.Add(dateTime, 1);
                                dataRow = source.NewRow();
                                dataRow["Date"] = dateTime;
                                // FITID is "FITID" + yyyyMMdd + a three-digit per-day counter,
                                // e.g. the second row on 5 March 2024 gives FITID20240305002. Ids
                                // depend on file order, so reordering rows changes them.
                                dataRow["FITID"] = "FITID" + Strings.Format(dateTime, "yyyyMMdd") + dictionary[dateTime].ToString("D3");
                                // Amounts use the German format, so "1.234,56" parses as 1234.56.
                                // A parse failure lands in failedRows under its exception message.
                                dataRow["Amount"] = decimal.Parse(array[14].Trim(), cultureInfo);
                                // Zero counts as DEBIT. Later checks can still override this with
                                // XFER or REPEATPMT.
                                dataRow["TRNTYPE"] = decimal.Compare(Conversions.ToDecimal(dataRow["Amount"]), 0m) > 0 ? "CREDIT" : "DEBIT";
                                dataRow["Currency"] = array[15].Trim();
                                dataRow["Account"] = array[0].Trim();
                                // Prefers column 8, falls back to column 7, and stores null when
                                // both are blank.
                                dataRow["Reference"] = !string.IsNullOrEmpty(array[8].Trim()) ? array[8].Trim() : (!string.IsNullOrEmpty(array[7].Trim()) ? array[7].Trim() : (object)null);
                                // Whitespace runs collapse to single spaces, then the memo is cut
                                // to at most 255 characters.
                                dataRow["Memo"] = regex.Match(Regex.Replace(array[4].Trim(), "\\s+", " ")).Value.Trim();
                                // Only outgoing rows with a counterparty get a shortened payee
                                // that is collected for the payee table. Incoming rows keep column
                                // 11 in full, or column 3 when it is blank.
                                if (decimal.Compare(Conversions.ToDecimal(dataRow["Amount"]), 0m) < 0 && !string.IsNullOrEmpty(array[11].Trim()))
                                {
                                    // A double space separates the counterparty name from trailing
                                    // detail, so only the part before the first "  " is kept.
                                    array2 = array[11].Trim().Contains("  ") ? array[11].Trim().Split(new[] { "  " }, StringSplitOptions.None) : new[] { array[11].Trim() };
                                    // Payee is capped at 32 characters after whitespace is
                                    // collapsed.
                                    dataRow["Payee"] = memoShortener.Match(Regex.Replace(array2.First().Trim(), "\\s+", " ")).Value.Trim();
                                    list.Add(Conversions.ToString(dataRow["Payee"]));
                                }
                                else
                                    dataRow["Payee"] = !string.IsNullOrEmpty(array[11].Trim()) ? array[11].Trim() : array[3].Trim();
                                // Transaction-type checks on column 3 run after the sign-based
                                // type and take precedence over it.
                                if (new[] { "ONLINE-UEBERWEISUNG", "UEBERTRAG" }.Contains(array[3].Trim()))
                                    dataRow["TRNTYPE"] = "XFER";
                                if (array[3].Trim().Equals("DAUERAUFTRAG"))
                                    dataRow["TRNTYPE"] = "REPEATPMT";
                                source.Rows.Add(dataRow);
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                Exception ex2 = ex;
                                if (failedRows.ContainsKey(ex2.Message))
                                    failedRows[ex2.Message]++;
                                else
                                    failedRows.Add(ex2.Message, 1);
                                ProjectData.ClearProjectError();
                            }
                        }
                    }
                    catch (Exception ex3)
                    {
                        ProjectData.SetProjectError(ex3);
                        Exception ex4 = ex3;
                        if (failedRows.ContainsKey(ex4.Message))
                            failedRows[ex4.Message]++;
                        else
                            failedRows.Add(ex4.Message, 1);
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
            // An empty result returns null, so callers must handle null as well as the dictionary.
            if (source.Rows.Count == 0)
            {
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
                result = null;
            }
            else
            {
                string[] array3 = source.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["Currency"])).Distinct().ToArray();
                // The file's currency replaces the passed-in currency only when every row shares
                // one currency.
                if (array3.Count() == 1)
                    text = array3.First();
                string[] array4 = source.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["Account"])).Distinct().ToArray();
                try
                {
                    string[] array5 = array4;
                    for (int i = 0; i < array5.Length; i++)
                    {
                        string account = array5[i];
                        string[] array6 = source.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(account)).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).Distinct().ToArray();
                        for (int j = 0; j < array6.Length; j++)
                        {
                            var cur = array6[j];
                            // Balance is the sum of all amounts in the file for this account and
                            // currency, not a running bank balance.
                            accountBalance = source.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(account) && ((DataRow)x)["Currency"].Equals(cur)).Select(x => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum();
                            DataRow dataRow2 = table.NewRow();
                            // Account number fills both the id and name columns. The balance is
                            // stored as a string, and the target table must have exactly six
                            // columns.
                            dataRow2.ItemArray = new object[6] { account, account, "Current / Checking", cur, Conversions.ToString(accountBalance), 1 };
                            table.Rows.Add(dataRow2);
                        }
                    }
                }
                catch (Exception ex5)
                {
                    ProjectData.SetProjectError(ex5);
                    Exception ex6 = ex5;
                    if (failedRows.ContainsKey(ex6.Message))
                        failedRows[ex6.Message]++;
                    else
                        failedRows.Add(ex6.Message, 1);
                    ProjectData.ClearProjectError();
                }
                if (list.Count > 0)
                {
                    foreach (string payee in list)
                    {
                        try
                        {
                            // Rebuilds the list of existing names on every payee, which costs
                            // payees × table rows. Empty names and names already present are
                            // skipped, including repeats within this file once they are added.
                            if (!string.IsNullOrEmpty(payee) && !dataTable.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["NAME"])).ToList().Contains(payee))
                            {
                                DataRow dataRow3 = dataTable.NewRow();
                                dataRow3["NAME"] = payee;
                                dataTable.Rows.Add(dataRow3);
                            }
                        }
                        catch (Exception ex7)
                        {
                            ProjectData.SetProjectError(ex7);
                            Exception ex8 = ex7;
                            if (failedRows.ContainsKey(ex8.Message))
                                failedRows[ex8.Message]++;
                            else
                                failedRows.Add(ex8.Message, 1);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                // Sorting by FITID within a date keeps file order because of the zero-padded
                // counter.
                source.DefaultView.Sort = "Date, FITID ASC";
                toolStripStatusLabel.Text = "Ready ...";
                if (failedRows.Count > 0)
                {
                    var sb = new System.Text.StringBuilder();
                    Array.ForEach(failedRows.Keys.ToArray(), delegate (string message)
                   {
                       sb.Append($"{message} ({failedRows[message]})\r\n");
                   });
                    MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    sb.Length = 0;
                }
                // Column index 1 must be Date in the target table's schema. The table is non-empty
                // here, so First and Last are safe.
                List<DateTime> list2 = source.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q).ToList();
                string[] source2 = source.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList().Distinct().ToArray();
                result = new Dictionary<string, object>
            {
                {
                    "startDate",
                    list2.First()
                },
                {
                    "endDate",
                    list2.Last()
                },
                {
                    "acType",
                    "CR"
                },
                {
                    "multiCurrency",
                    source2.Count() > 1
                },
                {
                    "priCur",
                    text
                },
                {
                    "accountNumber",
                    null
                }
            };
            }
            return result;
        }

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
        /// Chooses whichever of comma, tab or semicolon yields the most fields across all lines.
        /// The file is read once here and again by the parser.
        /// </summary>
        private static string DetectDelimiter(string filepath)
        {
            Dictionary<string, int> dictionary = new Dictionary<string, int>
            {
                {  "cm",  0},
                {  "tb",  0},
                {  "sc",  0}
            };
            string text = null;
            using (var streamReader = new StreamReader(filepath))
            {
                while (!streamReader.EndOfStream)
                {
                    try
                    {
                        text = streamReader.ReadLine();
                        // A line with no delimiter still splits into one piece, so every candidate
                        // gets at least 1 per line.
                        dictionary["cm"] += text.Split(',').Count();
                        dictionary["tb"] += text.Split(Conversions.ToCharArrayRankOne("\t")).Count();
                        dictionary["sc"] += text.Split(';').Count();
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            // On a tie the earlier entry wins, in the order cm, tb, sc, so comma beats the others
            // when counts are equal.
            string key = dictionary.Aggregate((KeyValuePair<string, int> l, KeyValuePair<string, int> r) => l.Value > r.Value ? l : r).Key;
            if (key.Equals("sc"))
                return ";";

            if (key.Equals("tb"))
                return "\t";

            return ",";
        }
    }
}
