/*
 * Imports a comma-separated bank statement into the caller's transaction table and returns a
 * summary of its date range and currencies. LoadFile reads its inputs from the args dictionary and
 * clears the transaction and account tables. It then turns each row dated in d-MMM-yy form into a
 * transaction with a generated FITID, a split memo and payee, and a transaction type. A balance is
 * tracked from the statement's balance column and written into one account row for the default
 * account. GetButton builds the toolbar button for this importer.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;

namespace Clydesdale
{
    public class Clydesdale : IBasicInterface
    {
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var table = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var accounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            _ = (DataTable)args["payeeTable"];
            _ = (Dictionary<string, double>)args["balances"];

            // Counts rows seen per date, so each row on the same day gets a rising three-digit
            // FITID suffix.
            var duplicates = new Dictionary<DateTime, int>();
            // Both tables are emptied first, so a load replaces earlier data instead of appending
            // to it.
            table.Rows.Clear(); accounts.Rows.Clear();

            string[] thisLine = null;
            DataRow dataRow = null;
            var dateParsed = DateTime.MinValue;
            var warnings = new Dictionary<string, int>(); int lastDate = 0; var balance = 1234.56M; _ = DateTime.MinValue;
            var newPayees = new List<string>();

            using (var parser = new TextFieldParser(filePath, System.Text.Encoding.UTF8) { HasFieldsEnclosedInQuotes = true, Delimiters = new[] { "," } })
            {
                while (!parser.EndOfData)
                {
                    thisLine = parser.ReadFields();
                    // Rows whose first field is not a d-MMM-yy date with English month names,
                    // such as headers, are skipped silently.
                    if (DateTime.TryParseExact(thisLine[0].Trim(), "d-MMM-yy", CultureInfo.InvariantCulture, DateTimeStyles.None, out dateParsed))
                    {
                        // Any failure while building a row, such as too few fields or an
                        // unparseable amount, drops that row and moves on to the next line.
                        try
                        {
                            // The count rises before the row is built, so a row that later fails
                            // still uses up its number.
                            if (duplicates.ContainsKey(dateParsed))
                                duplicates[dateParsed]++;
                            else
                                duplicates.Add(dateParsed, 1);

                            dataRow = table.NewRow();
                            dataRow["Date"] = dateParsed;
                            dataRow["Currency"] = thisLine[3].Trim();
                            dataRow["Account"] = defAccount;
                            // Example: the second row dated 5 Mar 2021 gets FITID20210305002.
                            dataRow["FITID"] = "FITID" + Strings.Format(dateParsed, "yyyyMMdd") + duplicates[dateParsed].ToString("D3");
                            // Parsing with en-US makes '.' the decimal point whatever the
                            // machine's culture.
                            dataRow["Amount"] = decimal.Parse(thisLine[1].Trim(), CultureInfo.GetCultureInfo("en-US"));
                            // Field 4 is split on commas. With two parts, memo is the first and
                            // payee the second. With more, memo is the last part and payee is the
                            // field with that text removed. With one part, memo and payee both get
                            // the whole field.
                            dataRow["Memo"] = thisLine[4].Split(',').Count() == 2 ? thisLine[4].Split(',').First().Trim() : thisLine[4].Split(',').Count() > 2 ? thisLine[4].Split(',').Last().Trim() : thisLine[4].Trim();
                            dataRow["Payee"] = thisLine[4].Split(',').Count() == 2 ? thisLine[4].Split(',').Last().Trim() : thisLine[4].Split(',').Count() > 2 ? thisLine[4].Replace(thisLine[4].Split(',').Last(), string.Empty).Trim() : thisLine[4].Trim();
                            // A description containing ATM takes precedence; otherwise a zero
                            // amount counts as DEBIT.
                            dataRow["TRNTYPE"] = thisLine[4].Contains("ATM") ? "ATM" : Conversions.ToDecimal(dataRow["Amount"]) > 0 ? "CREDIT" : "DEBIT";

                            // The starting sentinel makes the first parsed row set the balance;
                            // after that it is replaced only when a row is dated after the row
                            // parsed before it.
                            if (balance == 1234.56M || dateParsed.ToOADate() > lastDate)
                                balance = decimal.Parse(thisLine[2].Trim(), CultureInfo.GetCultureInfo("en-US"));

                            lastDate = (int)Math.Round(dateParsed.ToOADate());

                            table.Rows.Add(dataRow);
                        }
                        catch (Exception ex)
                        { _ = ex; continue; }
                    }
                }
            }

            if (table.Rows.Count == 0)
                progress.Text = "ERROR: File does not contain any transactions.";
            else
            {
                // Values are positional, so they must follow the accounts table's column order;
                // the default account fills the first two columns and the tracked balance the
                // fifth.
                DataRow newAccount = accounts.NewRow(); newAccount.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", currency, balance, 1 }; accounts.Rows.Add(newAccount);
                // Only the default view is sorted; the rows themselves stay in file order.
                table.DefaultView.Sort = "Date, FITID ASC";
                progress.Text = "Ready ...";

                if (warnings.Count > 0)
                {
                    var log = new System.Text.StringBuilder();
                    Array.ForEach(warnings.Keys.ToArray(), x => log.Append(x + " (" + warnings[x] + ")\r\n"));
                    _ = MessageBox.Show(log.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    log.Clear();
                }
            }

            // Column index 1 of each row is read as a date and sorted, so First and Last give the
            // statement's span.
            var startEnd = table.Rows.Cast<DataRow>().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
            var currencies = table.Rows.Cast<DataRow>().Where(x => !Information.IsDBNull(x["Currency"])).Select(x => Conversions.ToString(x["Currency"])).ToList().Distinct().ToArray();
            // Null signals an empty import; otherwise multiCurrency is true when more than one
            // distinct currency was read.
            return table.Rows.Count == 0 ? null : new Dictionary<string, object>
            {
                { "startDate", startEnd.First() }, { "endDate", startEnd.Last() },
                { "acType", "CR" },
                { "multiCurrency", currencies.Length > 1 },
                { "priCur", currency },
                { "accountNumber", null }
            };
        }

        /// <summary>
        /// The version string passed in is stored in the button's Tag.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args) => new ToolStripButton { Text = "Clydesdale Bank (UK)", DisplayStyle = ToolStripItemDisplayStyle.Text, Tag = Conversions.ToString(args["version"]), Size = new Size(140, 35), AutoSize = false, ForeColor = Color.Transparent, AutoToolTip = false };

    }
}
