/*
 * Loads a comma-separated transaction export into tables the caller supplies, and provides a
 * toolbar button for the host. LoadFile takes its tables, path, account prefix and status label
 * from the args dictionary. It empties the tables, then adds one transaction row for each line
 * whose second field reads as a date. It makes one account per prefix-plus-currency key, with its
 * balance taken from the first line seen for that key. It returns the date range and account
 * settings, or null when no transactions loaded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace TransferWise
{
    public class TransferWise : IBasicInterface
    {   
        public TransferWise(){
        }

        /// <summary>
        /// Builds a fixed 140 by 35 text-only button whose Tag holds the version from args; a
        /// missing "version" key throws.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Transfer Wise",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        public  Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Each argument is read by key and cast, so a missing key or wrong type throws before
            // either table is cleared.
            var argdataTable = (DataTable)args["table"];
            var argfilePath = Conversions.ToString(args["filePath"]);
            var argcurrency = Conversions.ToString(args["currency"]);
            var argaccountsTable = (DataTable)args["accounts"];
            var argdefAccount = Conversions.ToString(args["defAccount"]);
            var argprogressLbl = (ToolStripStatusLabel)args["progress"];
            var argpayeeTable = (DataTable)args["payeeTable"];
            var errorTypes = new Dictionary<string, int>();
            

            DataRow currentCsvRow;
            string[] readLine;

            DateTime tradeDate;

            // Collects each account key with its balance, then builds the account rows once
            // parsing ends.
            var AccountsDict = new Dictionary<string, double>();
            // Both tables are emptied first, so a load replaces earlier contents instead of
            // appending to them.
            argdataTable.Rows.Clear();
            argaccountsTable.Rows.Clear();

            // Reads Windows-1252 text split on commas, where quoted fields may contain commas.
            using (TextFieldParser argTextFile = new TextFieldParser(argfilePath, Encoding.GetEncoding(1252)))
            {
                var withBlock = argTextFile;
                withBlock.HasFieldsEnclosedInQuotes = true;
                withBlock.Delimiters = new[] { "," };
                // One try wraps the whole loop, so the first exception ends reading, and rows
                // already added stay in the table.
                try
                {
                    while (!withBlock.EndOfData)
                    {
                        readLine = withBlock.ReadFields();
                        // Tries the day-first formats first, then the current culture; a line
                        // passing neither is skipped without error.
                        if (DateTime.TryParseExact(readLine[1].Trim(),new[] { "dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy", "d-M-yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out tradeDate) || DateTime.TryParse(readLine[1].Trim(), out tradeDate))
                        {
                            currentCsvRow = argdataTable.NewRow();
                            currentCsvRow["Date"] = tradeDate;
                            currentCsvRow["Amount"] = Conversions.ToDouble(readLine[2].Trim());
                            // Only an amount above zero is CREDIT, so zero becomes DEBIT; a
                            // non-numeric amount throws.
                            currentCsvRow["TRNTYPE"] = Conversions.ToDouble(readLine[2].Trim()) > 0 ? "CREDIT" : "DEBIT";
                            currentCsvRow["FITID"] = readLine[0].Trim();
                            currentCsvRow["Memo"] = readLine[4].Trim();
                            currentCsvRow["Currency"] = readLine[3].Trim();

                            // Reading field 13 needs at least fourteen fields, and a shorter line
                            // throws out of the loop.
                            if (!string.IsNullOrEmpty(readLine[13].Trim()))
                            {
                                // Keeps the text after the first asterisk, e.g. "ABC* Shop"
                                // becomes "Shop".
                                currentCsvRow["Payee"] = readLine[13].Trim().Contains("*") ? readLine[13].Trim().Substring(readLine[13].Trim().IndexOf('*') + 1).Trim() : readLine[13].Trim();
                            }

                            if (!string.IsNullOrEmpty(readLine[5].Trim()))
                            {
                                currentCsvRow["Reference"] = readLine[5].Trim();
                            }

                            // Prefix "TW" with currency "EUR" gives the key "TWEUR".
                            currentCsvRow["Account"] = string.Format("{0}{1}", argdefAccount, readLine[3].Trim());
                            argdataTable.Rows.Add(currentCsvRow);
                            // Field 6 is stored only for the first line of each key; later lines
                            // never change it.
                            if (!AccountsDict.ContainsKey(string.Format("{0}{1}", argdefAccount, readLine[3].Trim())))
                            {
                                AccountsDict.Add(string.Format("{0}{1}", argdefAccount, readLine[3].Trim()), Conversions.ToDouble(readLine[6].Trim()));
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Counts errors per distinct message so the box lists each message once with
                    // its count.
                    if (errorTypes.ContainsKey(ex.Message))
                    {
                        errorTypes[ex.Message] = errorTypes[ex.Message] + 1;
                    }
                    else
                    {
                        errorTypes.Add(ex.Message, 1);
                    }
                }
            }
            // The row that stopped the import is reported, whether or not earlier rows loaded.
            if (errorTypes.Count > 0)
            {
                var sbErrors = new StringBuilder();
                Array.ForEach(errorTypes.Keys.ToArray(), delegate(string x)
                                {
                                    sbErrors.Append(x + " (" + Conversions.ToString(errorTypes[x]) + ")\r\n");
                                });
                MessageBox.Show(sbErrors.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                sbErrors.Length = 0;
            }
            // With no rows, the label shows the error and null is returned.
            if (argdataTable.Rows.Count == 0)
            {
                argprogressLbl.Text = "ERROR: File does not contain any transactions.";
            }
            else
            {
                // add account to accounttable
                foreach (string key in AccountsDict.Keys)
                {
                    // An account row the table rejects is dropped, and the remaining accounts are
                    // still added.
                    try
                    {
                        currentCsvRow = argaccountsTable.NewRow();
                        // The values fill columns by position, and the currency is the key's last
                        // three characters, e.g. "TWEUR" gives "EUR".
                        currentCsvRow.ItemArray = new object[]{
      											key,
      											key,
      											"Current / Checking",
        										key.Substring(key.Trim().Length - 3),
        										Conversions.ToString(AccountsDict[key]),
        										1};
                        argaccountsTable.Rows.Add(currentCsvRow);
                    }
                    catch (Exception)
                    {
                    }
                }

                // get start date
                List<DateTime> dates = argdataTable.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();

                // deliver back the start and end date for the Account element
                return new Dictionary<string, object>()
                {
                    {"startDate", dates.First()}, {"endDate", dates.Last()}, {"acType", "CR"}, {"multiCurrency", false}, {"accountNumber", null as string}
                };
            }

            return null;
        }
    }
}
