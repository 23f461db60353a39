/*
 * Imports a MayBank CSV statement into tables supplied by the caller, under the IBasicInterface
 * contract. LoadFile takes its tables, status label, default account, currency and balance
 * dictionary from the args dictionary, asks the user for a file through its own dialog, and picks
 * one of two column layouts from the first record. Each row whose date ParseDate accepts becomes a
 * transaction row; rows that throw are tallied by message rather than stopping the load.
 * Afterwards one account row is built per distinct account and a summary dictionary is returned,
 * or null on cancel, an empty result or a failure at that stage.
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
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace MayBank
{
    public class MayBank : IBasicInterface
    {
        public MayBank()
        {
            this.ownDialog = true;
        }

        /// <summary>
        /// Expects the args keys table, filePath, currency, accounts, dateFormat, defAccount,
        /// progress and balances; a missing key throws KeyNotFoundException before any dialog
        /// opens, and a wrong type throws InvalidCastException. The balances dictionary belongs to
        /// the caller and gains entries in place.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result;
            DataTable transactionTable = (DataTable)args["table"];
            Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accountTable = (DataTable)args["accounts"];
            Conversions.ToString(args["dateFormat"]);
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            // Counts transactions per date so each one gets a sequence number; the FITID combines
            // the date with this number, so the third transaction on a given day ends in 003.
            Dictionary<DateTime, int> fitidCounts = new Dictionary<DateTime, int>();
            DateTime date = DateTime.MinValue;
            CultureInfo cultureInfo = CultureInfo.GetCultureInfo("en-US");
            Dictionary<string, int> errors = new Dictionary<string, int>();
            // Distinct transaction dates, used at the end to produce startDate and endDate.
            List<DateTime> dates = new List<DateTime>();
            string[] fields = Array.Empty<string>();
            // Status text goes to the caller's label before the dialog opens and is reset to Ready
            // only when accounts are built.
            toolStripStatusLabel.Text = "Loading MayBank CSV file...";
            OpenFileDialog fd = new OpenFileDialog();
            fd.Title = "Select MayBank CSV file";
            fd.Filter = "CSV Files (*.csv)|*.csv;";
            // Disposes the dialog after use; on Cancel the method returns null and leaves both
            // tables untouched.
            using (fd)
            {
                if (fd.ShowDialog() == DialogResult.OK)
                {
                    // Both tables are cleared only once a file is chosen, so earlier results are
                    // replaced, not merged.
                    transactionTable.Rows.Clear();
                    accountTable.Rows.Clear();
                    // Reads the file as Windows-1252 text, splitting on commas and honoring quotes
                    // so that a comma inside a quoted field stays in that field.
                    TextFieldParser textFieldParser = new TextFieldParser(fd.FileName, Encoding.GetEncoding(1252));
                    
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    textFieldParser.Delimiters = new string[]
                    {
                        ","
                    };
                    using (textFieldParser)
                    {
                        // The first record is consumed as a header and never becomes a
                        // transaction; its first field selects the layout.
                        fields = textFieldParser.ReadFields();
                        
                        // A header starting with account number selects the layout that carries
                        // account, currency and balance on each row; any other first field selects
                        // the layout where every row is assigned to defAccount.
                        if (fields[0].Trim().ToLower().Equals("account number"))
                        {
                            while (!textFieldParser.EndOfData)
                            {
                                try
                                {
                                    fields = textFieldParser.ReadFields();
                                    
                                    // Rows whose column 12 date does not parse are skipped
                                    // silently and not counted as errors. A row with too few
                                    // columns or a number that fails to parse throws, and the
                                    // catch below records it.
                                    if (ParseDate(fields[12].Trim(), ref date))
                                    {
                                        if (fitidCounts.ContainsKey(date))
                                        {
                                            fitidCounts[date] = checked(fitidCounts[date] + 1);
                                        }
                                        else
                                        {
                                            fitidCounts.Add(date, 1);
                                        }
                                        DataRow transactionRow = transactionTable.NewRow();
                                        transactionRow["Date"] = date;
                                        transactionRow["Memo"] = fields[14].Trim();
                                        // Takes the amount from column 16 when it is numeric,
                                        // otherwise from column 17; NumberStyles.Currency with
                                        // en-US accepts thousands separators, a leading $ and
                                        // parentheses for negatives.
                                        transactionRow["Amount"] = double.Parse(fields[((!Versioned.IsNumeric(fields[16].Trim())) ? 17 : 16)], NumberStyles.Currency, cultureInfo);
                                        // The type is judged from column 17 alone: a numeric value
                                        // there marks the row CREDIT, anything else DEBIT.
                                        transactionRow["TRNTYPE"] = ((!Versioned.IsNumeric(fields[17].Trim())) ? "DEBIT" : "CREDIT");
                                        transactionRow["Reference"] = fields[15].Trim();
                                        // The date is read back from the row and equals date; the
                                        // counter, padded to three digits, keeps FITIDs distinct
                                        // within one load because it rises for each row on the
                                        // same date.
                                        transactionRow["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", Conversions.ToDate(transactionRow["Date"]), fitidCounts[date]);
                                        transactionRow["Account"] = fields[0].Trim();
                                        transactionRow["Currency"] = fields[3].Trim();
                                        transactionTable.Rows.Add(transactionRow);
                                        // Only the first parsed row of each account sets its
                                        // balance, from column 9; later rows, and keys already
                                        // present in the caller's dictionary, leave it unchanged.
                                        if (!balances.ContainsKey(fields[0].Trim()))
                                        {
                                            balances.Add(fields[0].Trim(), double.Parse(fields[9].Trim(), NumberStyles.Currency, cultureInfo));
                                        }
                                        if (!dates.Contains(date))
                                        {
                                            dates.Add(date);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // SetProjectError and ClearProjectError keep the Visual Basic
                                    // Err object in step; the real handling is the tally by
                                    // message, so identical failures collapse into one entry with
                                    // a count.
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
                        else
                        {
                            while (!textFieldParser.EndOfData)
                            {
                                try
                                {
                                    fields = textFieldParser.ReadFields();

                                    // In this layout the date is in column 2, and the account
                                    // comes from defAccount rather than the file.
                                    if (ParseDate(fields[2].Trim(), ref date))
                                    {
                                        if (fitidCounts.ContainsKey(date))
                                        {
                                            fitidCounts[date] = checked(fitidCounts[date] + 1);
                                        }
                                        else
                                        {
                                            fitidCounts.Add(date, 1);
                                        }
                                        DataRow transactionRow = transactionTable.NewRow();
                                        transactionRow["Date"] = date;
                                        // Joins columns 4 and 10 with a space; the outer Trim
                                        // removes that space when column 10 is empty.
                                        transactionRow["Memo"] = string.Format("{0} {1}", fields[4].Trim(), fields[10].Trim()).Trim();
                                        // A positive number in column 6 is treated as a
                                        // withdrawal: the amount is read from column 6 and negated
                                        // on the next line; otherwise column 7 is used unchanged.
                                        // For example, 120.50 in column 6 gives -120.50 and DEBIT,
                                        // while an empty column 6 with 300.00 in column 7 gives
                                        // 300 and CREDIT.
                                        transactionRow["Amount"] = double.Parse(fields[(Versioned.IsNumeric(fields[6].Trim()) && Conversions.ToDouble(fields[6].Trim()) > 0.0) ? 6 : 7], NumberStyles.Currency, cultureInfo);
                                        transactionRow["Amount"] = Operators.MultiplyObject(transactionRow["Amount"], (Versioned.IsNumeric(fields[6].Trim()) && Conversions.ToDouble(fields[6].Trim()) > 0.0) ? -1 : 1);
                                        // Here the type follows the sign, so an amount of zero
                                        // counts as CREDIT.
                                        transactionRow["TRNTYPE"] = ((!Operators.ConditionalCompareObjectLess(transactionRow["Amount"], 0, false)) ? "CREDIT" : "DEBIT");
                                        transactionRow["Reference"] = fields[5].Trim();
                                        transactionRow["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", Conversions.ToDate(transactionRow["Date"]), fitidCounts[date]);
                                        transactionRow["Account"] = defAccount;
                                        transactionRow["Currency"] = fields[17].Trim();
                                        transactionTable.Rows.Add(transactionRow);
                                        // The balance for defAccount comes from column 11 of the
                                        // first parsed row.
                                        if (!balances.ContainsKey(defAccount))
                                        {
                                            balances.Add(defAccount, double.Parse(fields[11].Trim(), NumberStyles.Currency, cultureInfo));
                                        }
                                        if (!dates.Contains(date))
                                        {
                                            dates.Add(date);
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
                    }
                }
                else
                {
                    return null;
                }
            }
            // With no rows, an error is shown on the status label and control falls through to
            // return null.
            if (transactionTable.Rows.Count == 0)
            {
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
            }
            else
            {
                try
                {
                    // The sort applies only to DefaultView; Rows keeps file order, and that order
                    // is what the loops below and the accountNumber lookup see.
                    transactionTable.DefaultView.Sort = "Date, FITID ASC";
                    // Builds one account row per distinct Account value, in order of first
                    // appearance.
                    foreach (object account in transactionTable.Rows.Cast<object>().Select((object w) => (DataRow)w).Select((DataRow w) => w["Account"]).Distinct().ToList())
                    {
                        string accountNumber = Conversions.ToString(account);
                        DataRow accountRow = accountTable.NewRow();
                        // Item order must match the accounts table's columns: the number twice, a
                        // fixed account type, the caller's currency, then the balance filled in
                        // below; the per-row Currency column is not consulted here.
                        object[] accountFields = new object[]
                        {
                            accountNumber,
                            accountNumber,
                            "Current / Checking",
                            currency,
                            null
                        };
                        double balance;
                        if (!balances.ContainsKey(accountNumber))
                        {
                            IEnumerable<DataRow> allRows = transactionTable.Rows.Cast<object>().Select((object w) => (DataRow)w);
                            balance = allRows.Sum((DataRow w) => Conversions.ToDouble(w["Amount"]));
                        }
                        else
                        {
                            balance = balances[accountNumber];
                        }
                        accountFields[4] = balance;
                        accountRow.ItemArray = accountFields;
                        accountTable.Rows.Add(accountRow);
                    }
                    toolStripStatusLabel.Text = "Ready ...";
                    // Failed rows do not stop the load; a single message box lists each distinct
                    // error message followed by its count, such as (3).
                    if (errors.Count > 0)
                    {
                        StringBuilder errorText = new StringBuilder();
                        Array.ForEach(errors.Keys.ToArray(), delegate (string x)
                        {
                            errorText.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n");
                        });
                        MessageBox.Show(errorText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        errorText.Length = 0;
                    }
                    // Min and Max of the recorded dates give the statement span; if dates were
                    // empty, Min would throw and the catch below would return null. acType and
                    // multiCurrency are fixed for this format.
                    Dictionary<string, object> details = new Dictionary<string, object>
                    {
                        {
                            "startDate",
                            dates.Min()
                        },
                        {
                            "endDate",
                            dates.Max()
                        },
                        {
                            "acType",
                            "CR"
                        },
                        {
                            "multiCurrency",
                            false
                        }
                    };
                    // accountNumber is the first row's account in file order, not in sorted-view
                    // order; balances hands back the same dictionary the caller passed in.
                    details.Add("accountNumber", transactionTable.Rows.Cast<object>().Select((object x) => (DataRow)x).Select((DataRow x) => x["Account"]).FirstOrDefault());
                    details.Add("balances", balances);
                    result = details;
                }
                catch (Exception ex)
                {
                    // Any failure while building accounts or the summary is swallowed and null is
                    // returned, while account rows already added stay in accountTable.
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                    result = null;
                }
                return result;
            }
            return null;
        }

        /// <summary>
        /// Accepts only a value of exactly three space-separated tokens, parsing the first as day,
        /// abbreviated month and four-digit year separated by / or -; the other two tokens are
        /// ignored, so the result has no time of day. On false the caller skips the row, and result
        /// is either DateTime.MinValue after a failed parse or unchanged when the token count is
        /// wrong.
        /// </summary>
        private bool ParseDate(string value, ref DateTime result)
        {
            bool parsed;
            string[] tokens = value.Split(new char[]
            {
                ' '
            });
            // The invariant culture supplies the month names, so "MMM" matching does not depend
            // on the machine's locale.
            if (tokens.Length == 3 && DateTime.TryParseExact(tokens[0].Trim(), new string[]
            {
                "d/MMM/yyyy",
                "dd/MMM/yyyy",
                "d-MMM-yyyy",
                "dd-MMM-yyyy"
            }, CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
            {
                parsed = true;
            }
            else
            {
                parsed = false;
            }
            return parsed;
        }

        /// <summary>
        /// Stores the version from args in Tag; AutoSize is off so that the fixed 140 by 35 size
        /// holds.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "MayBank (MY)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Set to true by the constructor; LoadFile opens its own file dialog.
        /// </summary>
        public bool ownDialog;
    }
}
