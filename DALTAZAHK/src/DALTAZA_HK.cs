/*
 * Reads a bank statement text file into the caller's transaction table and account table, and
 * returns the statement's date range. Callers get a toolbar button from GetButton and call
 * LoadFile with a dictionary of tables, settings and a status label. LoadFile reads the first
 * record as a header that gives the account and currency, skips the second record, and then reads
 * dated transaction rows and a "Closing Balance" footer that adds an account row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace DALTAZA_HK
{
    public class DALTAZA_HK : IBasicInterface
    {
        /// <summary>
        /// The button's Tag holds args["version"] as text. AutoSize is off, so the 140x35 size
        /// stays fixed.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "DALTAZA (HK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),

                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };

        }
        /// <summary>
        /// Clears both tables before parsing, so anything already in them is lost. Returns null
        /// when no transaction rows were added. Otherwise it returns the earliest and latest
        /// transaction dates with a fixed acType of "CR".
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result;


            DataTable table = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            var payeeList = from DataRow x in ((DataTable)args["payeeTable"]).Rows select Conversions.ToString(x["NAME"]);

            // Record state: 0 means the header comes next, 1 means the second record is skipped,
            // and 2 means every later record is in the body.
            int i = 0;
            DataRow transactions = null;

            string[] lines = null;
            DateTime d = DateTime.MinValue;
            // Counts transactions per date so each one gets its own FITID suffix.
            Dictionary<DateTime, int> lst = new Dictionary<DateTime, int>();
            double a;

            int errors = 0;
            table.Rows.Clear();
            accounts.Clear();


            // Uses code page 1252. Fields may be split by commas or tabs, and quoted fields may
            // contain either delimiter.
            using (TextFieldParser parser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
            {
                HasFieldsEnclosedInQuotes = true,
                Delimiters = new[] { ",", "\t" }
            })
            {
                while (!parser.EndOfData)
                {
                    //Processing row
                    string[] fields = parser.ReadFields();
                    switch (i)
                    {
                        case 0:
                            {
                                i = 1;
                                // The header's first field is split on spaces. The last word is
                                // the account, the third from last is the currency, and the second
                                // from last later sets the account type. For example, "... HKD
                                // Current 123-456" gives account 123-456 and currency HKD.
                                lines = fields[0].Split(' ');
                                table.Columns["Account"].DefaultValue = lines.Last().Trim();
                                table.Columns["Currency"].DefaultValue = lines[lines.Count() - 3].Trim();

                                break;
                            }

                        case 1:
                            {
                                i = 2;
                                break;
                            }

                        default:
                            {
                                // Statement footer- get closing balance
                                if (fields.Contains("Closing Balance"))
                                {
                                    string account = Conversions.ToString(table.Columns["Account"].DefaultValue);
                                    transactions = accounts.NewRow();

                                    // The footer's last field is read with double.Parse. This is
                                    // outside the try block, so a non-numeric balance throws out
                                    // of LoadFile.
                                    transactions.ItemArray = new object[]{
                        account,
                        account,
                        (lines[lines.Count() - 2].Trim() == "Current") ? "Current / Checking" : "Savings / Deposit",
                        Conversions.ToString(table.Columns["Currency"].DefaultValue),
                        double.Parse(fields[fields.Length - 1].Trim())
                    };

                                    accounts.Rows.Add(transactions);
                                }
                                else if (DateTime.TryParseExact(fields[0].Trim(), new[] { "d/M/yyyy", "dd/MM/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out d))
                                {
                                    try
                                    {
                                        // The per-date count goes up before the amount is parsed,
                                        // so a row whose amount fails still uses up a sequence
                                        // number.
                                        if (lst.ContainsKey(d))
                                        {
                                            lst[d] = lst[d] + 1;
                                        }
                                        else
                                        {
                                            lst.Add(d, 1);
                                        }
                                        // A non-empty field 3 counts as a withdrawal and is
                                        // negated, so "120.50" becomes -120.5. Otherwise field 4
                                        // is used. If both are empty, the row is skipped without
                                        // counting an error.
                                        if (double.TryParse(!string.IsNullOrEmpty(fields[3].Trim()) ? ("-" + fields[3].Trim()) : fields[4].Trim(), NumberStyles.Any, default(IFormatProvider), out a))
                                        {
                                            transactions = table.NewRow();
                                            transactions["Date"] = d;
                                            // FITID is Unique for each transaction
                                            transactions["FITID"] = "FITID" + Strings.Format(d, "yyyyMMdd") + lst[d].ToString("D3");
                                            transactions["Memo"] = fields[1].Trim();
                                            transactions["Payee"] = fields[2].Trim();
                                            // The type depends only on whether the payee field is
                                            // empty, not on the amount's sign.
                                            transactions["TRNTYPE"] = string.IsNullOrEmpty(fields[2].Trim()) ? "CREDIT" : "DEBIT";
                                            transactions["Amount"] = a;
                                            table.Rows.Add(transactions);
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // A row with fewer than five fields throws an index error
                                        // and lands here.
                                        errors++;
                                    }
                                }
                                break;
                            }
                    }
                }
            }

            if (table.Rows.Count == 0)
            {
                // The error count is reported only when no rows at all were added.
                MessageBox.Show("Error processing " + Conversions.ToString(errors) + " transactions.", "File does not contain any transactions.");

                return null;
            }


            progress.Text = "Ready ... ";

            // Sorting the default view changes only what views show, not the row order in the
            // table.
            table.DefaultView.Sort = "Date, FITID ASC";
            // Reads the date by column index 1, so this assumes "Date" is the second column.
            List<DateTime> dates = (from DataRow x in table.Rows select Conversions.ToDate(x[1])).OrderBy<DateTime, DateTime>(x => x).ToList<DateTime>();

            result = new Dictionary<string, object>
            {
                { "startDate", dates.First() },
                { "endDate", dates.Last() },
                { "rates", null },
                { "acType", "CR" },
                { "multiCurrency", false },
                {"accountNumber", null }
            };

            return result;

        }

    }
}
