/*
 * Parses a comma-separated bank statement export into a caller-supplied transaction DataTable and
 * a one-row accounts table, then returns a summary of the date range and currency flags. LoadFile
 * first reads header lines, taking an account number from a line starting "Transactions", and
 * stops at the row whose first field is "Date"; each later row whose first field parses as a date
 * becomes a transaction. Exceptions on single lines are counted by message instead of stopping the
 * load, and up to five messages are shown only when no transaction was added. GetButton builds the
 * toolbar button whose Tag carries the caller's version string.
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
using System.Text;
using System.Windows.Forms;

namespace CoventryBS
{
    public class CoventryBS : IBasicInterface
    {
        public CoventryBS()
        {
        }

        /// <summary>
        /// Every input comes from args, so a missing key throws KeyNotFoundException before any
        /// parsing. Both tables are cleared first, so an earlier load is discarded even when this
        /// one returns null.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result;
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accounts = (DataTable)args["accounts"];
            DataTable payeetable = (DataTable)args["payeeTable"];
            Dictionary<string, Dictionary<DateTime, decimal>> fxDictionary = (Dictionary<string, Dictionary<DateTime, decimal>>)args["FXDictionary"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            // Counts rows seen per trade date, so each FITID is numbered within its day.
            Dictionary<DateTime, int> statementFitIdTable = new Dictionary<DateTime, int>();
            DataRow transactionRow = null;
            string[] values = null;
            // Keyed by exception message, so repeated failures of the same kind collapse into one
            // entry with a count.
            Dictionary<string, int> errors = new Dictionary<string, int>();
            DateTime tradeDate = DateTime.MinValue;
            // Overwritten by every dated row, so it ends as the balance column of the last parsed
            // row in file order.
            decimal closingBalance = default(decimal);
            string acType = "Current / Checking";
            table.Rows.Clear();
            accounts.Rows.Clear();
            // Windows-1252 decoding with quoted fields, so commas inside a quoted description stay
            // in one field.
            TextFieldParser parser = new TextFieldParser(filePath, Encoding.GetEncoding(1252))
            {
                HasFieldsEnclosedInQuotes = true,
                Delimiters = new[] { "," }
            };
            try
            {
                while (true)
                {
                    try
                    {
                        values = parser.ReadFields();
                        if (values[0].StartsWith("Transactions"))
                        {
                            // Takes the text before the first '-', then its last space-separated
                            // word, left-padded with '*' to 13 characters; for example
                            // "Transactions 123456 - x" gives "*******123456".
                            defAccount = values[0].Split('-').First().Trim().Split(' ').Last().Trim().PadLeft(13, '*');
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        if (errors.ContainsKey(ex.Message))
                        {
                            errors[ex.Message] = checked(errors[ex.Message] + 1);
                        }
                        else
                        {
                            errors.Add(ex.Message, 1);
                        }
                        ProjectData.ClearProjectError();
                    }
                    // The header scan stops at the "Date" column row or at end of file. If
                    // ReadFields threw on the first line, values is still null and is not taken
                    // as the header row.
                    if (parser.EndOfData || (values != null && values[0].Trim().Equals("Date")))
                    {
                        break;
                    }
                }
                // With no account found, or with the placeholder number, the placeholder gets the
                // currency appended, for example "1234567890EUR".
                defAccount = ((Information.IsNothing(defAccount) || defAccount.Equals("1234567890")) ? string.Format("1234567890{0}", currency) : defAccount);
                while (!parser.EndOfData)
                {
                    try
                    {
                        // Rows whose first field is not a date are skipped silently and are not
                        // counted as errors.
                        values = parser.ReadFields();
                        // "Default" maps to a pattern needing a two-digit day, a one- or two-digit
                        // month and a four-digit year; any other value is used as the exact
                        // format.
                        if (DateTime.TryParseExact(values[0].Trim(), (Operators.CompareString(dateFormat, "Default", false) == 0) ? "dd/M/yyyy" : dateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out tradeDate))
                        {
                            transactionRow = table.NewRow();
                            transactionRow.BeginEdit();
                            if (statementFitIdTable.ContainsKey(tradeDate))
                            {
                                statementFitIdTable[tradeDate] = checked(statementFitIdTable[tradeDate] + 1);
                            }
                            else
                            {
                                statementFitIdTable.Add(tradeDate, 1);
                            }
                            // This runs before any column is set, so a row with an unparseable
                            // balance throws, is counted as an error and is not added.
                            closingBalance = decimal.Parse(values[4].Trim());
                            transactionRow["Date"] = tradeDate;
                            // The per-date counter gives, for example, "FITID" + yyyyMMdd + "003"
                            // for the third row on a date. It is incremented even for rows later
                            // dropped at zero amount, so numbers can skip.
                            transactionRow["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", tradeDate, statementFitIdTable[tradeDate]);
                            // A non-empty, non-zero column 2 is taken as a positive amount;
                            // otherwise column 3 is negated. Example: column 2 "" and column 3
                            // "12.50" give -12.50. The short-circuit keeps ToDecimal away from an
                            // empty column 2.
                            transactionRow["Amount"] = decimal.Multiply(decimal.Parse(values[(string.IsNullOrEmpty(values[2].Trim()) || decimal.Compare(Conversions.ToDecimal(values[2]), 0m) == 0) ? 3 : 2]), (!string.IsNullOrEmpty(values[2].Trim()) && decimal.Compare(Conversions.ToDecimal(values[2]), 0m) != 0) ? 1 : (-1));
                            // Zero would read as DEBIT, but such rows are never added.
                            transactionRow["TRNTYPE"] = ((decimal.Compare(Conversions.ToDecimal(transactionRow["Amount"]), 0m) > 0) ? "CREDIT" : "DEBIT");
                            transactionRow["Memo"] = values[1].Trim();
                            transactionRow["Payee"] = values[1].Trim();
                            transactionRow["Account"] = defAccount;
                            transactionRow["Currency"] = currency;
                            transactionRow.EndEdit();
                            // Zero-amount rows are built but left out of the table.
                            if (decimal.Compare(Conversions.ToDecimal(transactionRow["Amount"]), 0m) != 0)
                            {
                                table.Rows.Add(transactionRow);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        if (errors.ContainsKey(ex.Message))
                        {
                            errors[ex.Message] = checked(errors[ex.Message] + 1);
                        }
                        else
                        {
                            errors.Add(ex.Message, 1);
                        }
                        ProjectData.ClearProjectError();
                    }
                }
            }
            finally
            {
                // Runs even when an exception escapes the loops, so the file handle is released.
                if (parser != null)
                {
                    ((IDisposable)parser).Dispose();
                }
            }
            if (table.Rows.Count > 0)
            {
                progress.Text = "Ready ... ";
                // Only the DefaultView is sorted; the order of table.Rows is unchanged.
                table.DefaultView.Sort = "Date, FITID ASC";
                DataRow accountRow = accounts.NewRow();
                // The ItemArray order must match the accounts table's column order: account id,
                // name, type, currency, balance.
                accountRow.ItemArray = new object[]
                {
                    defAccount,
                    defAccount,
                    acType,
                    currency,
                    closingBalance
                };
                accounts.Rows.Add(accountRow);
                // Sorted ascending so First and Last give the statement range; the list cannot be
                // empty here because at least one row was added.
                List<DateTime> dates = table.Rows.Cast<object>().Where((object x) => !Information.IsDBNull(((DataRow)x)["Date"])).Select((object x) => Conversions.ToDate(((DataRow)x)["Date"])).OrderBy((DateTime q) => q).ToList();
                List<string> currencies = (from x in table.Rows.Cast<object>().Where((object x) => !Information.IsDBNull(((DataRow)x)["Currency"])).Select((object x) => Conversions.ToString(((DataRow)x)["Currency"])).ToArray()
                             select x).Distinct().ToList();
                if (currencies.Count == 1 && !currencies.First().Equals(currency))
                {
                    currency = currencies.First();
                }
                GC.WaitForPendingFinalizers();
                GC.Collect();
                // acType is fixed to "Current / Checking", so the code returned is always "CR";
                // rates and accountNumber are returned as null.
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
                        "rates",
                        null
                    },
                    {
                        "acType",
                        acType.StartsWith("Current") ? "CR" : "CC"
                    },
                    {
                        "priCur",
                        currency
                    },
                    {
                        "multiCurrency",
                        currencies.Union(new[] { currency }).Distinct().Count() > 1
                    },
                    {
                        "accountNumber",
                        null
                    }
                };
            }
            else
            {
                try
                {
                    if (errors.Keys.Count > 0)
                    {
                        // Only the first five distinct messages are listed, without their counts.
                        string errorList = string.Join("\r\n", errors.Keys.ToArray().Take(5));
                        MessageBox.Show(string.Format("The following errors occured:{0}{1}{2}{3}", new object[]
                        {
                            "\r\n",
                            "\r\n",
                            errorList,
                            "\r\n"
                        }), "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                catch (Exception ex)
                {
                    // A failure while showing the message box is swallowed so that the method
                    // still returns null.
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                // Null tells the caller that no transaction was loaded.
                result = null;
            }
            return result;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Fixed 140x35 size with AutoSize off; the Tag holds args["version"] converted to a
            // string.
            return new ToolStripButton
            {
                Text = "Coventry BS (UK)",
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
