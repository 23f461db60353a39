/*
 * Imports a comma-separated, quote-aware statement file read as code page 1252 into the caller's
 * transaction and account tables, and builds the toolbar button for it. LoadFile scans lines until
 * it finds a header row holding all four expected column names. "Ending balance" lines seen before
 * that header supply a closing date and a balance. Every later row whose first field parses as a
 * date becomes a transaction with a per-date sequence id. After the scan it adds one account row,
 * fills in a missing or zero balance from the transaction total, shows any collected errors, and
 * returns the date range and account details. The tables and balances dictionary passed in are
 * changed in place.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

using BankOfAmerica.My;

namespace BankOfAmerica
{
    public class BankOfAmerica : IBasicInterface
    {
        public BankOfAmerica()
        {
        }

        /// <summary>
        /// Every key read below must be present in args, or the lookup or cast throws before any
        /// parsing starts; returns null when no transaction row was produced.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable trx = (DataTable)args["table"];
            string strfilePath = Conversions.ToString(args["filePath"]);
            string strCurrency = Conversions.ToString(args["currency"]);
            DataTable acc = (DataTable)args["accounts"];
            string dtFormat = Conversions.ToString(args["dateFormat"]);
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            DataRow resRow = null;
            string[] splData = null;
            DateTime sDate = DateTime.MinValue;
            // Errors are counted by message text so that repeated failures become one line in the
            // final message box.
            Dictionary<string, int> errors = new Dictionary<string, int>();
            var stmtDates = new List<DateTime>();
            string acType = "Current / Checking";
            // Per-date counter that makes the ids of rows sharing a date distinct.
            var TrxNumbers = new Dictionary<DateTime, int>();
            // Short-date patterns of the current culture, later tried in order with
            // InvariantCulture.
            string[] dftsToTry = CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns('d');
            string[] expFlds = new[] { "Date", "Description", "Amount", "Running Bal." };

            // Only a value longer than four characters that is not "Default" is persisted; an
            // empty or "Default" value leaves the saved format unchanged.
            if (dtFormat.Length > 4 && Operators.CompareString(dtFormat, "Default", false) != 0)
            {
                MySettingsProperty.Settings.dateFormat = dtFormat;
                MySettingsProperty.Settings.Save();
            }

            if (!string.IsNullOrEmpty(MySettingsProperty.Settings.dateFormat))
            {
                // Union places the saved format first and drops it from the culture list if it
                // already appears there.
                dftsToTry = new[] { MySettingsProperty.Settings.dateFormat }.Union(dftsToTry).ToArray();
            }

            using (var textFieldParser = new TextFieldParser(strfilePath, Encoding.GetEncoding(1252)))
            {
                // Quoted fields keep commas inside descriptions from splitting a field.
                textFieldParser.HasFieldsEnclosedInQuotes = true;
                textFieldParser.Delimiters = new[] { "," };
                try
                {
                    while (!textFieldParser.EndOfData)
                    {
                        splData = textFieldParser.ReadFields();
                        if (splData[0].Trim().StartsWith("Ending balance", StringComparison.OrdinalIgnoreCase))
                        {
                            try
                            {
                                // The closing date is taken from the last space-separated word of
                                // the "Ending balance" label.
                                stmtDates.Add(DateTime.ParseExact(splData[0].Split(' ').Last().Trim(), dftsToTry, CultureInfo.InvariantCulture, DateTimeStyles.None));
                                // The amount comes from the second field, or from the third when
                                // the second is blank; a second "Ending balance" line for the same
                                // currency throws on Add, after its date has already been
                                // recorded.
                                balances.Add(strCurrency, Convert.ToDouble(decimal.Parse(string.IsNullOrEmpty(splData[1].Trim()) ? splData[2].Trim() : splData[1].Trim())));
                            }
                            catch (Exception ex1)
                            {
                                ProjectData.SetProjectError(ex1);
                                // A zero placeholder is added only when no balance exists yet;
                                // LoadFile later replaces a zero balance with the transaction sum.
                                if (balances.Keys.Count == 0)
                                {
                                    balances.Add(strCurrency, 0d);
                                }
                                ProjectData.ClearProjectError();
                            }
                        }
                        else
                        {
                            // Intersect counts distinct matches, so all four names must appear
                            // exactly, with case and spacing as written.
                            if (expFlds.Intersect(splData).Count() == expFlds.Count())
                            {
                                // Rows already in the caller's tables are discarded once the
                                // header is found.
                                acc.Rows.Clear();
                                trx.Rows.Clear();
                                // The inner loop reads to the end of the file, so no line after
                                // the header is checked for "Ending balance".
                                while (!textFieldParser.EndOfData)
                                {
                                    try
                                    {
                                        splData = textFieldParser.ReadFields();
                                        // Lines whose first field is not a date are skipped
                                        // silently and are not counted as errors.
                                        if (DateTime.TryParseExact(splData[0], dftsToTry, CultureInfo.InvariantCulture, DateTimeStyles.None, out sDate))
                                        {
                                            // The date is recorded before the beginning-balance
                                            // check, so that row still widens the statement range.
                                            if (!stmtDates.Contains(sDate))
                                            {
                                                stmtDates.Add(sDate);
                                            }

                                            if (splData[1].Trim().StartsWith("Beginning balance", StringComparison.OrdinalIgnoreCase))
                                            {
                                                continue;
                                            }

                                            resRow = trx.NewRow();
                                            resRow["Date"] = sDate;
                                            // A parse failure here lands in the per-row catch,
                                            // which drops only this row.
                                            resRow["Amount"] = decimal.Parse(splData[2].Trim());
                                            resRow["Memo"] = splData[1].Trim();
                                            // A zero amount is typed CREDIT.
                                            resRow["TRNTYPE"] = Operators.ConditionalCompareObjectLess(resRow["Amount"], 0, false) ? "DEBIT" : "CREDIT";
                                            if (TrxNumbers.ContainsKey(sDate))
                                            {
                                                TrxNumbers[sDate] += 1;
                                            }
                                            else
                                            {
                                                TrxNumbers.Add(sDate, 1);
                                            }
                                            // The id joins the formatted date with the counter
                                            // padded to three digits, so the second row of a day
                                            // ends in 002; numbering follows file order.
                                            resRow["FITID"] = "FITID" + Strings.Format(sDate, "yyyyMMddhhmmss") + TrxNumbers[sDate].ToString("D3");
                                            trx.Rows.Add(resRow);
                                        }
                                    }
                                    catch (Exception ex2)
                                    {
                                        // The row loop continues with the next line after
                                        // recording the message.
                                        ProjectData.SetProjectError(ex2);
                                        if (errors.ContainsKey(ex2.Message))
                                        {
                                            errors[ex2.Message] += 1;
                                        }
                                        else
                                        {
                                            errors.Add(ex2.Message, 1);
                                        }
                                        ProjectData.ClearProjectError();
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex3)
                {
                    // A failure outside the row loop ends reading, but rows already added are
                    // kept.
                    ProjectData.SetProjectError(ex3);
                    if (errors.ContainsKey(ex3.Message))
                    {
                        errors[ex3.Message] += 1;
                    }
                    else
                    {
                        errors.Add(ex3.Message, 1);
                    }
                    ProjectData.ClearProjectError();
                }
            }
            // This also covers a file in which the header row was never found.
            if (trx.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }

            // Only the default view is sorted; the table's own row order stays as read.
            trx.DefaultView.Sort = "Date, FITID ASC";

            DataRow resAcc = acc.NewRow();
            // A zero here may be the placeholder or a genuine zero, and both are replaced by the
            // sum of amounts; for example, rows of -20 and 50 give 30.
            if (balances.TryGetValue(strCurrency, out double dCalcBalance) && dCalcBalance == 0d)
            {
                balances[strCurrency] = trx.Rows.Cast<object>().Select(x => (DataRow)x).Select(x => Conversions.ToDouble(x["Amount"])).Sum();
            }
            else if (dCalcBalance == 0d)
            {
                balances.Add(strCurrency, trx.Rows.Cast<object>().Select(x => (DataRow)x).Select(x => Conversions.ToDouble(x["Amount"])).Sum());
            }

            // Values are assigned by position, so their order must match the account table's
            // column order.
            resAcc.ItemArray = new object[] { defAccount, defAccount, acType, strCurrency, balances[strCurrency] };
            acc.Rows.Add(resAcc);
            progress.Text = "Ready ...";
            if (errors.Count > 0)
            {
                var msgText = new StringBuilder();
                // Each line reads as the message followed by its count in parentheses.
                Array.ForEach(errors.Keys.ToArray(), x => msgText.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                _ = MessageBox.Show(msgText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                msgText.Length = 0;
            }

            // stmtDates cannot be empty here, because each added transaction recorded its date
            // first.
            stmtDates.Sort();
            return new Dictionary<string, object>
            {
                { "startDate", stmtDates.First() },
                { "endDate", stmtDates.Last() },
                { "acType", "CR" },
                { "multiCurrency", false },
                { "accountNumber", defAccount },
                { "balances", balances }
            };
        }

        /// <summary>
        /// The version string is stored in the button's Tag; its layout is fixed at 140 by 35 with
        /// automatic sizing turned off.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton {
                Text = "Bank Of America (US)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
