/*
 * Imports a semicolon-delimited, Windows-1252 bank statement export into caller-supplied
 * DataTables and returns the statement's date range and account metadata. Lines whose first field
 * is a known header label update the period dates, account number or currency used for later
 * lines. Lines starting with a date become transaction rows with a generated FITID. Per-line
 * failures are tallied by message and shown together after the file is read. An accounts table is
 * then built from the transactions, with a balance for each account. `GetButton` only builds the
 * toolbar entry and shares no state with `LoadFile`.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace postfinanceCH
{
    public class postfinance : IBasicInterface
    {
        public postfinance()
        {
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // The button is text-only with a fixed 140x35 size, and `Tag` carries the caller's
            // "version" value as a string.
            return new ToolStripButton()
            {
                Text = "PostFinance (CH)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args[("version")]),
                Size = new Size((int)140, (int)35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Every args key is read before either table is cleared, so a missing key
        /// (KeyNotFoundException) or a wrong type (InvalidCastException) leaves both tables
        /// untouched. On success `tbl` and `tblAccounts` hold only this file's data.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> results;
            DataTable tbl = (DataTable)args[("table")];
            string FilePath = Conversions.ToString(args[("filePath")]);
            string Currency = Conversions.ToString(args[("currency")]);
            DataTable tblAccounts = (DataTable)args[("accounts")];
            string DefaultAcctNum = Conversions.ToString(args[("defAccount")]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args[("progress")];
            // Counts transactions per date, so each row on the same date gets the next sequence
            // number in its FITID.
            Dictionary<DateTime, int> dupID = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args[("payeeTable")];
            tbl.Rows.Clear();
            tblAccounts.Rows.Clear();
            string[] CurrentLine = null;
            decimal Amount = 0.00m;
            DataRow row = null;
            Dictionary<string, int> errors = new Dictionary<string, int>();
            List<DateTime> dates = new List<DateTime>();
            // "Buchungsart:" is matched here but has no case below, so that line is consumed and
            // ignored rather than tried as a transaction.
            string[] headers = new[] { "Datum von:", "Datum bis:", "Buchungsart:", "Konto:", "Währung:" };
            Dictionary<string, decimal> bals = new Dictionary<string, decimal>();
            using (Microsoft.VisualBasic.FileIO.TextFieldParser reader = new Microsoft.VisualBasic.FileIO.TextFieldParser(FilePath, System.Text.Encoding.GetEncoding(1252)))
            {
                reader.HasFieldsEnclosedInQuotes = true;
                reader.Delimiters = new[] { ";" };
                while (!reader.EndOfData)
                {
                    CurrentLine = reader.ReadFields();
                    progress.Text = ("Loading PostFinance (CH) file .... line: " + Conversions.ToString(reader.LineNumber));
                    if (headers.Contains(CurrentLine[0].Trim()))
                    {
                        switch (CurrentLine[0].Trim() ?? "")
                        {
                            case "Datum von:":
                                {
                                    // The "yyyy-M-d" format accepts one- or two-digit months and
                                    // days; a null provider means the current culture. A malformed
                                    // header date is not caught and aborts the whole load.
                                    dates.Add(DateTime.ParseExact(CurrentLine[1].Trim(), "yyyy-M-d", provider: null, style: System.Globalization.DateTimeStyles.AssumeLocal));
                                    break;
                                }

                            case "Datum bis:":
                                {
                                    dates.Add(DateTime.ParseExact(CurrentLine[1].Trim(), "yyyy-M-d", provider: null, style: System.Globalization.DateTimeStyles.AssumeLocal));
                                    break;
                                }

                            case "Konto:":
                                {
                                    // A "Konto:" header replaces the caller's default account for
                                    // all transaction lines that follow it.
                                    DefaultAcctNum = CurrentLine[1].Trim();
                                    break;
                                }

                            case "Währung:":
                                {
                                    Currency = CurrentLine[1].Trim();
                                    break;
                                }
                        }
                    }
                    else if (DateTime.TryParseExact(CurrentLine[0].Trim(), "yyyy-M-d", provider: null, style: System.Globalization.DateTimeStyles.AssumeLocal, result: out DateTime dt))
                    {
                        try
                        {
                            // Takes the amount from field 3, or from field 4 when field 3 is
                            // blank, parsed with en-US rules so "1,234.50" becomes 1234.50. A line
                            // with too few fields throws and is tallied below.
                            Amount = decimal.Parse(CurrentLine[string.IsNullOrEmpty(CurrentLine[(3)].Trim()) ? (4) : (3)], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-US"));
                            row = tbl.NewRow();
                            if (dupID.ContainsKey(dt))
                            {
                                dupID[dt] = checked(dupID[dt] + 1);
                            }
                            else
                            {
                                dupID.Add(dt, (int)1);
                            }

                            row[("Date")] = dt;
                            // For example, the third transaction on a given date gets "FITID" +
                            // yyyyMMdd + "003". Past 999 the suffix grows to four digits.
                            row[("FITID")] = "FITID" + Strings.Format(dt, ("yyyyMMdd")) + dupID[dt].ToString("D3");
                            // A zero amount is classed as DEBIT.
                            row[("TRNTYPE")] = Amount > 0 ? "CREDIT" : "DEBIT";
                            row[("Memo")] = CurrentLine[(1)].Trim();
                            row[("Amount")] = Amount;
                            row[("Currency")] = Currency;
                            row[("Account")] = DefaultAcctNum;
                            tbl.Rows.Add(row);
                            // Only the first non-blank field 5 seen for an account is kept as its
                            // balance, and later values are ignored.
                            if (!bals.ContainsKey(DefaultAcctNum) && CurrentLine.Length > 5 && !string.IsNullOrEmpty(CurrentLine[(5)].Trim()))
                            {
                                bals.Add(DefaultAcctNum, decimal.Parse(CurrentLine[(5)], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-US")));
                            }
                        }
                        catch (Exception ex)
                        {
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message] = checked(errors[ex.Message] + 1);
                            }
                            else
                            {
                                errors.Add(ex.Message, (int)1);
                            }
                        }
                    }
                }
            }

            // Returning null signals failure even when some lines produced errors but no row
            // survived.
            if (tbl.Rows.Count == 0)
            {
                progress.Text = ("ERROR: Could not parse file. No transactions found.");
                results = null;
                return results;
            }

            if (errors.Count > 0)
            {
                System.Text.StringBuilder errBuild = new System.Text.StringBuilder();
                // Each entry is shown as "message (count)" on its own line.
                Array.ForEach(errors.Keys.ToArray(), x => errBuild.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                MessageBox.Show(errBuild.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                errBuild.Length = 0;
            }

            var accounts = tbl.Rows.Cast<object>().Select(x => (DataRow)x).Where(x => !Information.IsDBNull(x[("Account")])).Select(x => Conversions.ToString(x[("Account")])).ToList().Distinct();
            foreach (var acct in accounts)
            {
                // Without a balance from the file, the balance is the sum of that account's
                // amounts, formatted to two decimals and parsed back. For example, -20.50 and 100
                // give 79.50.
                decimal bank = bals.ContainsKey(acct) ? bals[acct] : Conversions.ToDecimal(tbl.Rows.Cast<object>().Select(x => (DataRow)x).Where(x => x[("Account")].Equals(acct)).Select(x => Conversions.ToDecimal(x[("Amount")])).Sum().ToString("N2"));
                row = tblAccounts.NewRow();
                // Values follow `tblAccounts`' column order: account number twice, a fixed type
                // label, the currency of the account's first row, the balance, and 1.
                row.ItemArray = new object[] { acct, acct, "Current / Checking", tbl.Rows.Cast<DataRow>().First(x => x[("Account")].Equals(acct))[("Currency")], bank, (int)1 };
                tblAccounts.Rows.Add(row);
            }

            // Only the default view is sorted; the order of `tbl.Rows` is unchanged.
            tbl.DefaultView.Sort = ("Date, FITID ASC");
            // Unless both period headers were read, the range is rebuilt from the table's second
            // column, sorted, so `First` and `Last` become the earliest and latest values.
            if (dates.Count != 2)
                dates = tbl.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[(1)])).OrderBy(q => q).ToList();
            progress.Text = ("Ready ...");
            // With two header dates, `startDate` and `endDate` follow the order in which those
            // headers appeared in the file.
            results = new Dictionary<string, object>() { { ("startDate"), dates.First() } , { ("endDate"), dates.Last() } , { ("acType"), "CC" } , { ("multiCurrency"), false } , { ("accountNumber"), null } };
            return results;
        }
    }
}
