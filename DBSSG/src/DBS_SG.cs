/*
 * Parses a bank CSV statement into tables the caller supplies: LoadFile fills the transaction
 * table and adds one account row, and GetButton builds the toolbar button for this loader.
 * LoadFile tells two layouts apart by the first non-empty row. In one, an "Account Details For:"
 * section holds a ledger balance and a header before the transaction rows. In the other, a header
 * block gives the account and a date, and the next row gives the balance. Both layouts share the
 * per-date FITID counter, the type-code map and the error tally, which is reported once at the
 * end.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace DBS_SG
{
    /// <summary>
    /// Holds no fields, so each call works only on the arguments passed to it.
    /// </summary>
    public class DBS_SG : IBasicInterface
    {
        /// <summary>
        /// Expects args to hold table, filePath, currency, accounts, defAccount, progress and
        /// balances. A missing key or a wrong type throws before any parsing starts. Returns null
        /// when no transaction was loaded; otherwise returns the date range, the account number and
        /// the balances.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable transactionList = (DataTable)args["table"];
            string fileName = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accountList = (DataTable)args["accounts"];
            string accountNumber = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel labProgress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // Counts rows per date so FITIDs stay unique within a file; e.g. the third row dated 5
            // Mar 2021 gets FITID20210305003.
            Dictionary<DateTime, int> fitidList = new Dictionary<DateTime, int>();
            DataRow newRow = null;
            string[] currentRow = null;
            DateTime transactionDate = DateTime.MinValue;
            Dictionary<string, int> errorList = new Dictionary<string, int>();
            // Maps the statement's type codes to OFX transaction types; a code not listed falls
            // back to CREDIT or DEBIT by the sign of the amount.
            Dictionary<string, string> ofxType = new Dictionary<string, string>()
            {
                { "INT", "INT" },
                { "SAL", "DIRECTDEP" },
                { "BILL", "PAYMENT" },
                { "ATFEE", "FEE" },
                { "ADP", "DEP" },
                { "AWL", "ATM" },
                { "POS", "POS" }
            };

            // Both output tables are emptied first, so each call replaces an earlier load rather
            // than adding to it.
            transactionList.Rows.Clear();
            accountList.Rows.Clear();
            List<DateTime> transactionDates = new List<DateTime>();

            // Stays null until the header row of the second layout is read; after that, rows go to
            // the transaction branch.
            string ver = null;
            using (var txtReader = new TextFieldParser(fileName))
            {
                txtReader.HasFieldsEnclosedInQuotes = true;
                txtReader.Delimiters = new string[] { "," };

                while (!txtReader.EndOfData)
                {
                    try
                    {
                        currentRow = txtReader.ReadFields();
                        // Rows whose first field is blank are skipped in both layouts.
                        if (string.IsNullOrEmpty(currentRow[0].Trim()))
                        {
                            continue;
                        }
                        else if (currentRow[0].Trim().Contains("Account Details For:"))
                        {
                            // The account number is the last space-separated word of the row's
                            // last field.
                            accountNumber = currentRow.Last().Split(' ').Last();
                            // Reads the section header up to the column-title row containing
                            // "Transaction Date". A blank row jumps straight to that check, fails
                            // it, and reading goes on.
                            do try
                            {
                                currentRow = txtReader.ReadFields();
                                if (string.IsNullOrEmpty(currentRow[0].Trim())) { continue; }

                                if (currentRow[0].Trim().Contains("Ledger Balance:"))
                                {
                                    currency = "SGD";
                                    // Add throws if SGD is already a key in balances; the catch
                                    // below tallies that error and reading continues.
                                    balances.Add(currency, Conversions.ToDouble(currentRow[1].Trim()));
                                }
                            }
                            catch (Exception x)
                            {
                                // A failing row is counted as in the outer catch, and the section
                                // goes on with its next row.
                                errorList[x.Message] = errorList.ContainsKey(x.Message) ? errorList[x.Message] + 1 : 1;
                            }
                            while (!currentRow[0].Trim().Contains("Transaction Date"));

                            // Reads every remaining row. Only rows whose first field parses as a
                            // date in either format become transactions, so other lines are passed
                            // over without an error.
                            while (!txtReader.EndOfData) try
                            {
                                currentRow = txtReader.ReadFields();
                                if (DateTime.TryParseExact(currentRow[0].Trim(), new string[] { "d-MMM-yy", "d MMM yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out transactionDate))
                                {
                                    newRow = transactionList.NewRow();
                                    newRow["Date"] = transactionDate.Date;

                                    // When the detail starts with BY, field 5 carries the memo and
                                    // reference: after PART/REF: the first word is the memo and
                                    // the last is the reference. Without that prefix, the whole
                                    // field is the memo and no reference is set.
                                    if (currentRow[4].StartsWith("BY"))
                                    {
                                        newRow["Memo"] = currentRow[5].StartsWith("PART/REF:") ? currentRow[5].Replace("PART/REF:", string.Empty).Split(' ').First() : currentRow[5].Trim();
                                        newRow["Reference"] = currentRow[5].StartsWith("PART/REF:") ? currentRow[5].Replace("PART/REF:", string.Empty).Split(' ').Last() : null;
                                        // The payee is the text after the last colon of field 4.
                                        newRow["Payee"] = currentRow[4].Split(':').Last().Trim();
                                    }
                                    else
                                    {
                                        newRow["Memo"] = currentRow[4].Replace("  ", " ").Trim();
                                        newRow["Payee"] = currentRow[5].Replace("  ", " ").Trim();
                                        if (!string.IsNullOrEmpty(currentRow[6].Trim()))
                                        {
                                            newRow["Reference"] = currentRow[6].Trim();
                                        }
                                    }

                                    // Field 2 holds the withdrawal and field 3 the deposit. A
                                    // withdrawal is stored negated as a double; otherwise the
                                    // deposit text is stored as read.
                                    newRow["Amount"] = (string.IsNullOrEmpty(currentRow[2].Trim())) ? (object)currentRow[3].Trim() : Conversions.ToDouble(currentRow[2].Trim()) * -1;

                                    newRow["TRNTYPE"] = ofxType.ContainsKey(currentRow[1].Trim()) ? ofxType[currentRow[1].Trim()] : (Operators.ConditionalCompareObjectGreater(newRow["Amount"], 0, false) ? "CREDIT" : "DEBIT");

                                    if (fitidList.ContainsKey(transactionDate))
                                    {
                                        fitidList[transactionDate] += 1;
                                    }
                                    else
                                    {
                                        fitidList.Add(transactionDate, 1);
                                    }

                                    newRow["FITID"] = "FITID" + Strings.Format(transactionDate, "yyyyMMdd") + fitidList[transactionDate].ToString("D3");
                                    newRow["Currency"] = "SGD";
                                    newRow["Account"] = accountNumber;

                                    transactionList.Rows.Add(newRow);
                                }
                            }
                            catch (Exception x)
                            {
                                // A failing row is counted as in the outer catch, and the section
                                // goes on with its next row.
                                errorList[x.Message] = errorList.ContainsKey(x.Message) ? errorList[x.Message] + 1 : 1;
                            }
                            // Leaves the outer loop, since the inner loop has already read to the
                            // end of the file.
                            break;
                        }
                        else if (ver is null)
                        {
                            // This is the first non-empty row of the second layout; the last
                            // space-separated word of field 1 becomes the account number.
                            ver = currentRow[1].Replace(" ", "|").Split('|').Last();
                            accountNumber = ver;

                            currentRow = txtReader.ReadFields();
                            // The next row's field 1 is parsed with the current culture and kept
                            // as a date bound alongside the transaction dates.
                            transactionDates.Add(DateTime.Parse(currentRow[1].Trim()));

                            // One more row is read and then discarded, because the loop reads
                            // again at its top.
                            currentRow = txtReader.ReadFields();
                        }
                        else
                        {
                            // The first row after the header gives the balance for the caller's
                            // currency. The next row is then read, so it can still be tested as a
                            // transaction in this pass.
                            if (balances.Count == 0)
                            {
                                balances.Add(currency, double.Parse(currentRow[1].Trim()));
                                currentRow = txtReader.ReadFields();

                            }

                            // Only the d-MMM-yy form is accepted in this layout; any other row is
                            // passed over without an error.
                            if (DateTime.TryParseExact(currentRow[0].Trim(), "d-MMM-yy", CultureInfo.InvariantCulture, DateTimeStyles.None, out transactionDate))
                            {
                                newRow = transactionList.NewRow();
                                newRow["Date"] = transactionDate.Date;

                                newRow["Memo"] = currentRow[4].Replace("  ", " ").Trim();
                                newRow["Payee"] = currentRow[5].Replace("  ", " ").Trim();
                                // Deposits in field 3 stay positive and withdrawals in field 2 are
                                // negated; e.g. a withdrawal of 12.50 becomes -12.5.
                                newRow["Amount"] = (string.IsNullOrEmpty(currentRow[2].Trim())) ? Conversions.ToDouble(currentRow[3].Trim()) * 1 : Conversions.ToDouble(currentRow[2].Trim()) * -1;
                                newRow["TRNTYPE"] = ofxType.ContainsKey(currentRow[1].Trim()) ? ofxType[currentRow[1].Trim()] : (Operators.ConditionalCompareObjectGreater(newRow["Amount"], 0, false) ? "CREDIT" : "DEBIT");

                                if (fitidList.ContainsKey(transactionDate))
                                {
                                    fitidList[transactionDate] += 1;
                                }
                                else
                                {
                                    fitidList.Add(transactionDate, 1);
                                }

                                newRow["FITID"] = "FITID" + Strings.Format(transactionDate, "yyyyMMdd") + fitidList[transactionDate].ToString("D3");
                                transactionList.Rows.Add(newRow);
                            }
                        }   
                    }
                    catch (Exception x)
                    {
                        // Every failure on a row counts toward its message, so a repeated error
                        // shows once with a count.
                        if (errorList.ContainsKey(x.Message))
                        {
                            errorList[x.Message] += 1;
                        }
                        else
                        {
                            errorList.Add(x.Message, 1);
                        }
                    }
                }
            }

            // An empty result is reported only on the status label; no account row is added and no
            // error box is shown.
            if (transactionList.Rows.Count == 0)
            {
                labProgress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }

            // The dates of the loaded rows are appended, so Min() and Max() below span the file.
            transactionDates.AddRange(transactionList.Rows.Cast<DataRow>().Select(r => (DateTime)r["Date"]));
            // FITID's zero-padded counter makes same-day rows sort in file order, up to 999 rows a
            // day.
            transactionList.DefaultView.Sort = "Date, FITID ASC";

            var arow = accountList.NewRow();
            // Reads the balance stored under the current currency value, so that key must have
            // been added above or the indexer throws.
            arow.ItemArray = new object[] { accountNumber, accountNumber, "Current / Checking", currency, balances[currency] };
            accountList.Rows.Add(arow);

            labProgress.Text = "Ready ...";

            if (errorList.Count > 0)
            {
                StringBuilder sbError = new StringBuilder();
                // Each distinct message is listed once with its count; e.g. a message seen three
                // times ends with (3).
                Array.ForEach(errorList.Keys.ToArray(), x => sbError.Append(x + " (" + errorList[x] + ")\r\n"));
                MessageBox.Show(sbError.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                sbError.Length = 0;
            }

            // startDate and endDate span the header date and every transaction date; acType and
            // multiCurrency are fixed values.
            return new Dictionary<string, object>
            {
                { "startDate", transactionDates.Min() },
                { "endDate", transactionDates.Max() },
                { "acType", "SA" },
                { "multiCurrency", false },
                { "accountNumber", accountNumber },
                { "balances", balances }
            };
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Tag carries the caller's version string, and with AutoSize off the button keeps its
            // 140 by 35 size.
            return new ToolStripButton
            {
                Text = "DBS (SG)",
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
