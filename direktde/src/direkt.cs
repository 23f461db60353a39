/*
 * Imports a semicolon-separated bank statement export into a caller-supplied transaction table and
 * fills an accounts table from it. A row whose first field holds Kontonummer is a header that sets
 * the payee and memo columns for the rows after it. Each row with a parseable booking date becomes
 * a transaction. Failing rows are tallied by error message and reported once in a message box, and
 * the earliest and latest dates are returned.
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
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;

namespace direktde
{
    // file is an ANSI, semi-colon CSV
    // columns in order are:
    // Kontonummer
    // Buchungsdatum Buchungstag
    // Wertstellung (Valuta)
    // Vorgang (Buchungstext)
    // Buchungsbetrag
    // Kontostand

    public class direkt : IBasicInterface
    {
        /// <summary>
        /// Tag carries the caller's version argument as a string, and AutoSize is off so the fixed
        /// 140 by 35 size is kept.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args) =>
            new ToolStripButton()
            {
                Text = "1822 Direkt (DE)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };

        /// <summary>
        /// A missing key in args throws from the dictionary indexer. Both tables are cleared first,
        /// and null is returned when no transaction row survives.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            // Counts the bookings seen on each calendar day, giving each transaction a day-local
            // sequence number for its FITID.
            var currentDays = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];

            table.Rows.Clear();
            accounts.Rows.Clear();
            string[] fields = null;
            decimal amount = 0m;
            DataRow nr = null;
            DateTime dt = DateTime.MinValue;
            Dictionary<string, int> errors = new Dictionary<string, int>();
            bool myHasPayee = false;
            bool My18Format = false;
            int[] mvwzIdx = null;
            string[] MyHeaderRow = null;

            // The eighteen Vwz column names; a header containing all of them selects the joined
            // memo layout.
            var headers = new string[] { "Vwz.0", "Vwz.1", "Vwz.2", "Vwz.3", "Vwz.4", "Vwz.5", "Vwz.6", "Vwz.7", "Vwz.8", "Vwz.9", "Vwz.10", "Vwz.11", "Vwz.12", "Vwz.13", "Vwz.14", "Vwz.15", "Vwz.16", "Vwz.17" };

            using (var parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)) { HasFieldsEnclosedInQuotes = true, Delimiters = new string[] { ";" } })
            {
                while (!parser.EndOfData)
                {
                    fields = parser.ReadFields();
                    // A header row can appear anywhere, and each one replaces the column layout
                    // used for the rows after it.
                    if (parser.LineNumber == 0 || fields[0].Contains("Kontonummer"))
                    {
                        MyHeaderRow = fields;
                        myHasPayee = MyHeaderRow.Contains("Empfänger/Auftraggeber Name");
                        // Intersect yields distinct names, so all 18 must be present; a header
                        // with only some Vwz columns keeps the single memo column at index 6.
                        My18Format = MyHeaderRow.Intersect(headers).Count() == 18;
                        var headerRow = MyHeaderRow;
                        mvwzIdx = headerRow.Where(x => headers.Contains(x)).Select(x => Array.IndexOf(headerRow, x)).ToArray();
                    }
                    progress.Text = "Loading 1822 Direkt file .... line: " + Conversions.ToString(parser.LineNumber);
                    // Only rows whose second field parses as a day.month.year hour:minute date
                    // become transactions, so header, footer, blank and one-field lines fall
                    // through silently.
                    if (fields.Length > 1 && DateTime.TryParseExact(fields[1].Trim(), "d.M.yyyy H:mm", null, DateTimeStyles.AssumeLocal, out dt))
                    {
                        try
                        {
                            // Amounts use German formatting, so 1.234,56 parses as 1234.56, and a
                            // parse failure sends the row to the error tally.
                            amount = decimal.Parse(fields[4], NumberStyles.Any, CultureInfo.GetCultureInfo("de-DE"));
                            // This check follows the amount parse, so an opening balance row with
                            // a bad amount is still reported as an error, but it never advances
                            // the day counter.
                            if (fields[3].ToLower().Equals("opening balance"))
                            {
                                // do not process Opening Balance transaction
                                continue;
                            }
                            nr = table.NewRow();
                            // The counter advances before the remaining columns are read, so a row
                            // that fails further down still uses up its sequence number.
                            if (currentDays.ContainsKey(dt.Date))
                            {
                                currentDays[dt.Date] += 1;
                            }
                            else
                            {
                                currentDays.Add(dt.Date, 1);
                            }
                            nr["Date"] = dt;
                            // The counter is per day, so the third booking on a day gives a suffix
                            // like 003; IDs depend on file order and repeat across files.
                            nr["FITID"] = "FITID" + Strings.Format(dt, "yyyyMMdd") + currentDays[dt.Date].ToString("D3");
                            // A zero amount is not greater than zero, so it is typed DEBIT.
                            nr["TRNTYPE"] = amount.CompareTo(0.0m) > 0 ? "CREDIT" : "DEBIT";
                            // In the 18-column layout, non-blank Vwz fields are trimmed and joined
                            // with spaces, so Miete, blank, Mai gives Miete Mai.
                            nr["Memo"] = !My18Format ? fields[6].Trim() : string.Join(" ", mvwzIdx.Where(x => !string.IsNullOrEmpty(fields[x].Trim())).Select(x => fields[x].Trim()).ToArray());
                            // Without the named payee column, the payee is taken from index 7, and
                            // a row too short for it throws and is tallied.
                            nr["Payee"] = fields[myHasPayee ? Array.IndexOf(MyHeaderRow, "Empfänger/Auftraggeber Name") : 7].Trim();
                            nr["Amount"] = amount;
                            nr["Currency"] = currency;
                            nr["Account"] = fields[0].Trim();
                            table.Rows.Add(nr);
                        }
                        catch (Exception ex)
                        {
                            // Errors are grouped by message text, so two rows failing the same way
                            // give one entry with count 2, and neither row is added.
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message] += 1;
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }
                        }
                    }
                }
            }
            // The accounts table was already cleared above, so a failed load leaves it empty too.
            if (table.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            if (errors.Count > 0)
            {
                StringBuilder errorMessages = new StringBuilder();
                // Each line reads message (count), and loading then continues with the good rows.
                Array.ForEach(errors.Keys.ToArray(), x => errorMessages.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                MessageBox.Show(errorMessages.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                errorMessages.Length = 0;
            }

            // build the account table
            foreach (var acct in table.Rows.Cast<object>()
                .Where(x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Account"]))).Select(x => Conversions.ToString(((DataRow)x)["Account"])).ToList().Distinct())
            {
                // One row per distinct non-null account number, whose balance is the sum of that
                // account's amounts formatted with two decimals, so -50 and 1200 give 1,150.00 in
                // an English culture.
                DataRow row = accounts.NewRow();
                // ItemArray fills columns by position, so this order must match the accounts
                // table's column layout.
                row.ItemArray = new object[] { acct, acct, "Current / Checking", currency,
                    table.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(acct)).Select(x => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum().ToString("N2"),
                    1
                };
                accounts.Rows.Add(row);
            }

            // Only the default view is sorted; table.Rows stays in file order.
            table.DefaultView.Sort = "Date, FITID ASC";
            // Column 1 is read by position as a date, and because at least one row is guaranteed
            // above, First and Last give the earliest and latest values.
            var dates = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
            progress.Text = "Ready ...";
            return new Dictionary<string, object>
            {
                { "startDate", dates.First() },
                { "endDate", dates.Last() },
                { "acType", "CC" },
                { "multiCurrency", false },
                { "accountNumber", null }
            };
        }
    }
}
