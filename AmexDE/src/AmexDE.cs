/*
 * Reads a comma-separated card statement in ISO-8859-1 and fills the caller's transaction table
 * with one row per dated line, parsing amounts in German number format and flipping their sign.
 * The first row decides which of two column layouts applies. Rows that throw are skipped and
 * counted by error message. Afterwards the accounts table gets a single account whose balance is
 * the sum of all loaded amounts. The date range and account metadata are returned in a dictionary.
 * GetButton supplies the toolbar button the host shows for this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace AmexDE
{
    public class AmexDE : IBasicInterface
    {
        public AmexDE()
        {
        }

        /// <summary>
        /// Needs the keys table, filePath, currency, accounts, defAccount, progress and balances in
        /// args; a missing key throws before either table is touched. Returns null, with a message
        /// in the progress label, when no transaction row was loaded.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Unpack variables from arguments
            DataTable table = (DataTable)args["table"];
            string path = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // Never read or changed here, only handed back unchanged under the same key in the
            // result.
            var balances = (Dictionary<string, double>)args["balances"];

            // Counts the rows seen so far for each transaction date, so the new layout can number
            // its generated FITIDs per day.
            var dates = new Dictionary<DateTime, int>();
            DataRow row = null;
            var data = default(string[]);
            var date = DateTime.MinValue;
            // Maps each exception message to how often it occurred, so one bad line does not abort
            // the whole import.
            var ErrStat = new Dictionary<string, int>();
            // German format uses a comma for decimals and a period for grouping, so "1.234,56"
            // parses as 1234.56.
            var provider = new CultureInfo("de-DE");

            // Clear existing transactions and accounts
            table.Rows.Clear();
            // Both tables are emptied before parsing, so they stay empty if the file yields no
            // rows.
            accounts.Rows.Clear();

            // Add transactions to table
            using (var parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(path, System.Text.Encoding.GetEncoding("iso-8859-1")))
            {
                // Quoted fields let descriptions and decimal-comma amounts contain commas without
                // being split into extra columns.
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };

                // Get Fields
                data = parser.ReadFields();

                // File comes in two different variants, new has a header at the start
                if (data.Intersect(new string[] { "Datum", "Beschreibung", "Karteninhaber", "Konto #", "Betrag" }).Count() == 5)
                {
                    // New style
                    while (!parser.EndOfData)
                    {
                        try
                        {
                            data = parser.ReadFields();
                            if (string.IsNullOrEmpty(data[0].Trim()))
                                continue;
                            if (data.Length <= 1)
                                continue;
                            // Only lines whose first field is a day/month/year date become
                            // transactions; other lines are dropped without counting as errors.
                            if (DateTime.TryParseExact(data[0].Trim(), new string[] { "dd/MM/yyyy", "d/M/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                            {
                                row = table.NewRow();
                                row["Date"] = date;
                                // New layout: column 0 is the date, 1 the description and 4 the
                                // amount. A file value of "12,50" becomes -12.50 and is typed
                                // DEBIT; zero is also DEBIT.
                                row["Amount"] = decimal.Parse(data[4].Trim(), provider) * decimal.MinusOne;
                                row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0m ? "CREDIT" : "DEBIT";
                                // Payee is the untrimmed text before the first asterisk, for
                                // example "SHOP " from "SHOP *123".
                                row["Payee"] = data[1].Contains("*") ? data[1].Split('*').First() : null;
                                // Collapses each run of two or more whitespace characters into a
                                // single space.
                                row["Memo"] = Regex.Replace(data[1].Trim(), @"\s{2,}", " ").Trim();
                                row["Currency"] = currency;
                                // Ensure that FITID is unique
                                if (dates.ContainsKey(date))
                                {
                                    dates[date] += 1;
                                }
                                else
                                {
                                    dates.Add(date, 1);
                                }
                                // The third row on a given day gets "FITID" + yyyyMMdd + "003".
                                // The IDs depend on file order, and a thousandth row on one day
                                // widens past three digits.
                                row["FITID"] = "FITID" + Strings.Format(date, "yyyyMMdd") + dates[date].ToString("D3");
                                row["Account"] = defAccount;
                                table.Rows.Add(row);
                            }
                        }
                        catch (Exception ex)
                        {
                            if (ErrStat.ContainsKey(ex.Message))
                            {
                                ErrStat[ex.Message] += 1;
                            }
                            else
                            {
                                ErrStat.Add(ex.Message, 1);
                            }
                        }
                    }
                }
                else
                {
                    // Old style
                    while (!parser.EndOfData)
                    {
                        try
                        {
                            // Old layout: column 0 is the date, 1 a reference, 2 the amount and 3
                            // the description.
                            data = parser.ReadFields();
                            if (string.IsNullOrEmpty(data[0].Trim()))
                                continue;
                            if (data.Length <= 1)
                                continue;

                            if (DateTime.TryParseExact(data[0].Trim(), new string[] { "dd/MM/yyyy", "d/M/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                            {
                                row = table.NewRow();
                                row["Date"] = date;
                                row["Amount"] = decimal.Parse(data[2].Trim(), provider) * decimal.MinusOne;
                                row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0m ? "CREDIT" : "DEBIT";
                                row["Payee"] = data[3].Contains("*") ? data[3].Split('*').First() : null;
                                // Unlike the new layout, inner whitespace runs in the memo are
                                // kept as they are.
                                row["Memo"] = data[3].Trim();
                                row["Currency"] = currency;

                                // The per-date counter is kept up here too, though this branch
                                // takes its FITID from the file.
                                if (dates.ContainsKey(date))
                                {
                                    dates[date] += 1;
                                }
                                else
                                {
                                    dates.Add(date, 1);
                                }
                                // FITID is the trimmed text after the last colon of column 1, or
                                // the whole field when it has no colon.
                                row["FITID"] = data[1].Split(':').Last().Trim();
                                row["Account"] = defAccount;
                                table.Rows.Add(row);
                            }
                        }
                        catch (Exception ex)
                        {
                            if (ErrStat.ContainsKey(ex.Message))
                            {
                                ErrStat[ex.Message] += 1;
                            }
                            else
                            {
                                ErrStat.Add(ex.Message, 1);
                            }
                        }
                    }
                }
            }

            if (table.Rows.Count == 0)
            {
                // If no rows consider load a failure
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            else
            {
                // Build Accounts Table
                table.DefaultView.Sort = "Date, FITID ASC";
                DataRow account = accounts.NewRow();
                // Values are positional and must match the column order of the accounts table.
                // Every loaded row carries defAccount, so the balance is the sum of all amounts.
                account.ItemArray = new object[] { defAccount, defAccount, "Credit Card", currency, table.Rows.Cast<object>().Select(a => (DataRow)a).Where(a => Operators.ConditionalCompareObjectEqual(a["Account"], defAccount, false)).Sum(a => Conversions.ToDecimal(a["Amount"])) };
                accounts.Rows.Add(account);

                // Return control to main form
                progress.Text = "Ready ...";

                // Process and display any errors from import
                if (ErrStat.Count > 0)
                {
                    var sb = new StringBuilder();
                    // Lists each distinct message once, followed by its count in parentheses.
                    Array.ForEach(ErrStat.Keys.ToArray(), (x) => { sb.Append(x + " (" + Conversions.ToString(ErrStat[x]) + ")\r\n"); });
                    MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    sb.Length = 0;
                }

                // The table is non-empty here, so First and Last find the earliest and latest
                // transaction dates. The account type and single-currency flag are fixed values.
                var output = new Dictionary<string, object>
        {
          {
            "startDate",
            (from x in table.Rows.Cast<object>()
            where !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Date"]))
            select Conversions.ToDate(((DataRow)x)["Date"]) into q
            orderby q
            select q).ToList().First()
          },
          {
            "endDate",
            (from x in table.Rows.Cast<object>()
            where !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Date"]))
            select Conversions.ToDate(((DataRow)x)["Date"]) into q
            orderby q
            select q).ToList().Last()
          },
          {
            "acType",
            "SA"
          },
          {
            "multiCurrency",
            false
          },
          {
            "accountNumber",
            defAccount
          },
          {
            "balances",
            balances
          }
        };
                return output;
            }
        }

        /// <summary>
        /// With AutoSize off, the button keeps its fixed 140x35 size. Tag carries the version
        /// string from args, which must contain the "version" key.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "Amex (DE)",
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
