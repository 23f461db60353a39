/*
 * Imports a Starling Bank CSV statement into DataTables supplied by the caller, and supplies a
 * toolbar button for this importer. LoadFile first reads the header line. It then turns each row
 * whose first field parses as a date into a transaction with a FITID numbered in sequence per day.
 * Each such row also overwrites the running ending balance. A row that repeats the header layout
 * instead switches the currency used for the rows after it. When at least one transaction was
 * added, one account row is created and a summary dictionary is returned; otherwise the result is
 * null, and the collected errors may be shown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace StarlingBank
{
    public class StarlingBank : IBasicInterface
    {
        public StarlingBank()
        {
        }

        /// <summary>
        /// Needs the keys table, filePath, currency, dateFormat, accounts, defAccount, progress,
        /// balances and payeeTable in args; an absent key or a value of the wrong type throws
        /// before the file is opened.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result = null;

            DataTable tranTable = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string curISO = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            DataTable payeeTable = (DataTable)args["payeeTable"];

            // Counts transactions per yyyyMMdd key, so the third row on a day gets the suffix 003
            // in its FITID.
            Dictionary<string, int> ofxIdOccurrences = new Dictionary<string, int>();
            string previousId = null;
            string[] fieldsRead = null;
            decimal endingBalance = 0m;
            DataRow newRow = null;
            Dictionary<string, int> errors = new Dictionary<string, int>();

            // Both tables are cleared, so each load replaces what an earlier load put there.
            tranTable.Rows.Clear();
            accounts.Rows.Clear();

            // Read the header line.
            string[] headers = null;

            using (Microsoft.VisualBasic.FileIO.TextFieldParser MyReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                MyReader.HasFieldsEnclosedInQuotes = true;
                MyReader.Delimiters = new string[] { "," };
                headers = MyReader.ReadFields();

                // If the amount header contains "(", use the code inside it as currency.
                if (headers[4].Contains("("))
                    curISO = headers[4].Substring(headers[4].IndexOf("(") + 1, 3);

                while (!MyReader.EndOfData)
                {
                    try
                    {
                        fieldsRead = MyReader.ReadFields();

                        // Parse date.
                        DateTime parsedDate;
                        // "Default" selects day/month/year with unpadded day and month; rows whose
                        // date does not parse fall through to the repeated-header check.
                        if (DateTime.TryParseExact(fieldsRead[0].Trim(), (dateFormat == "Default") ? "d/M/yyyy" : dateFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out parsedDate))
                        {
                            previousId = parsedDate.ToString("yyyyMMdd").Trim();

                            newRow = tranTable.NewRow();
                            newRow["Date"] = parsedDate;
                            newRow["Amount"] = decimal.Parse(fieldsRead[4].Trim(), System.Globalization.CultureInfo.InvariantCulture);
                            // A zero amount is classed as DEBIT, because only a positive amount
                            // counts as CREDIT.
                            newRow["TRNTYPE"] = (Conversions.ToDecimal(newRow["Amount"]) > 0m) ? "CREDIT" : "DEBIT";

                            if (ofxIdOccurrences.ContainsKey(previousId))
                                ofxIdOccurrences[previousId]++;
                            else
                                ofxIdOccurrences.Add(previousId, 1);

                            newRow["FITID"] = string.Format("FITID{0}{1:D3}", previousId, ofxIdOccurrences[previousId]);
                            newRow["Currency"] = curISO;
                            newRow["Account"] = string.Format("{0}{1}", defAccount, curISO);
                            newRow["Memo"] = Regex.Replace(fieldsRead[2].Trim(), @"\s+", " ");
                            newRow["Payee"] = fieldsRead[1].Trim();
                            // Overwritten on every parsed row, so it ends as the balance column of
                            // the last dated row in file order.
                            endingBalance = decimal.Parse(fieldsRead[5].Trim(), System.Globalization.CultureInfo.InvariantCulture);

                            // The seventh column is optional; when it is absent, Reference is left
                            // unset.
                            if (fieldsRead.Count() > 6)
                                newRow["Reference"] = fieldsRead[6].Trim();

                            tranTable.Rows.Add(newRow);
                        }
                        else if (fieldsRead.Intersect(new string[] { "Date", "Counter Party", "Reference", "Type", "Spending Category" }).Count() == 5 && fieldsRead.Any(f => f.StartsWith("Amount (")) && fieldsRead.Any(f => f.StartsWith("Balance (")))
                        {
                            // Uses the first parenthesised text in the joined row, so "Amount
                            // (EUR)" makes later rows EUR.
                            curISO = Regex.Match(string.Join(",", fieldsRead), @"\(.*?\)").Groups[0].ToString().Replace("(", string.Empty).Replace(")", string.Empty).Trim();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors are counted per message, so a bad amount or a short row drops
                        // only that row and the loop goes on.
                        if (errors.ContainsKey(ex.Message))
                            errors[ex.Message]++;
                        else
                            errors.Add(ex.Message, 1);
                    }
                }
            }

            if (tranTable.Rows.Count > 0)
            {
                DataRow newAccount = null;
                progress.Text = "Ready ... ";
                // Sorts only the default view; the Rows collection keeps file order.
                tranTable.DefaultView.Sort = "Date, FITID ASC";

                // Add Account details.
                newAccount = accounts.NewRow();
                // Account ID and name are both defAccount followed by the currency, and the
                // balance is the last row's balance column.
                newAccount.ItemArray = new object[] {
                    string.Format("{0}{1}", defAccount, curISO),
                    string.Format("{0}{1}", defAccount, curISO),
                    "Current / Checking", curISO, endingBalance
                };
                accounts.Rows.Add(newAccount);

                // Sorted ascending so that First and Last give the date range; every added row has
                // a Date, so the list is not empty here.
                List<DateTime> transactionDates = tranTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Date"])).Select(x => Conversions.ToDate(((DataRow)x)["Date"])).OrderBy(q => q).ToList();
                List<string> transactionCurrencies = tranTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).Distinct().ToArray().ToList();
                // When all rows share one currency that differs from the current one, that
                // currency becomes the reported primary currency.
                if (transactionCurrencies.Count == 1 && !transactionCurrencies.First().Equals(curISO))
                    curISO = transactionCurrencies.First();

                GC.WaitForPendingFinalizers();
                GC.Collect();

                result = new Dictionary<string, object>
                {
                    { "startDate", transactionDates.First() },
                    { "endDate", transactionDates.Last() },
                    { "rates", null },
                    { "acType", "CR" },
                    { "priCur", curISO },
                    { "multiCurrency", transactionCurrencies.Union(new string[] { curISO }).Distinct().Count() > 1 },
                    { "accountNumber", null }
                };
            }
            else if (errors.Keys.Count > 0)
            {
                try
                {
                    // Lists at most five distinct messages; an exception from showing the box is
                    // swallowed and null is still returned.
                    MessageBox.Show("The following errors occured:" + "\r\n" +
                        "\r\n" + string.Join("\r\n", errors.Keys.ToArray().Take(5)) + "\r\n",
                        "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                catch (Exception)
                {
                }
            }

            return result;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // The version from args travels in Tag; the button keeps a fixed 140x35 size because
            // AutoSize is off.
            return new ToolStripButton
            {
                Text = "Starling Bank (UK)",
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
    /// The contract an importer meets: LoadFile fills the supplied tables and returns a summary,
    /// and GetButton supplies its toolbar entry.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
