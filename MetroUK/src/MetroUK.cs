/*
 * Imports a bank statement CSV into the caller's transaction table and builds the toolbar button
 * that represents this importer. LoadFile scans the file for one of two header rows, then parses
 * each following line into a row, giving the old layout a generated per-day FITID and the new
 * layout its own reference. The most recent balance seen becomes the opening entry of the caller's
 * account table. The returned dictionary carries the earliest and latest transaction dates, or
 * null when no row was imported.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace MetroUK
{
    /// <summary>
    /// Stateless: every value LoadFile uses comes from its args dictionary, so one instance can be
    /// reused across imports.
    /// </summary>
    public class MetroUK : IBasicInterface
    {

        public MetroUK()
        {
        }

        /// <summary>
        /// Expects args keys "table", "filePath", "currency", "dateFormat", "accounts",
        /// "defAccount", "progress", "balances" and "payeeTable"; a missing key throws before any
        /// file is read, and the casts fail if the values have other types.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            
            Dictionary<string, object> result;
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);

            string defCurrency = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accountTable = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string,double> balances = (Dictionary<string,double>)args["balances"];
            IEnumerable<DataRow> payeeTable = ((DataTable)args["payeeTable"]).Rows.Cast<DataRow>();
            payeeTable.Select(x => Conversions.ToString(x["NAME"]));

            DataRow accRow = null;
            DateTime dateValue = DateTime.MinValue;
            // Counts transactions per date so each row of the old layout gets a distinct FITID
            // within its day.
            Dictionary<DateTime, int> FITID = new Dictionary<DateTime, int>();

            int errorLines = 0;
            string[] myDateFormat;

            // "Default" accepts both unpadded and padded day/month, so "5/3/2023" and "05/03/2023"
            // both parse; any other setting is used as the single exact pattern.
            if (dateFormat.Equals("Default"))
            {
                myDateFormat = new[] {"d/M/yyyy", "dd/MM/yyyy"};
            }
            else
            {
                myDateFormat = new[] { dateFormat };
            }

            // The caller's tables are emptied first, so rows from an earlier import never mix with
            // this one.
            table.Rows.Clear();
            accountTable.Clear();

            // Column defaults fill Currency and Account for rows that do not set them, such as
            // every row of the new layout.
            table.Columns["Currency"].DefaultValue = defCurrency;
            table.Columns["Account"].DefaultValue = defAccount;

            string[] oldCSVHeader = {
                "Date", "Transaction Type", "Reference", "Currency", "Money Out", "Money In", "Balance"
            };

            string[] newCSVHeader = {
                "BookingDate", "ValueDate", "Transaction Type", "Transaction Reference", "Payer/Payee Name", "Payment Reference", "Money In/Out", "Balance"
            };

            DateTime lastDay = DateTime.MinValue;
            double lastBalance = 0;

            // Fields may be quoted and separated by commas or tabs; the file is read as
            // Windows-1252 text.
            using (var MyReader = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                string[] currentRow = null;
                MyReader.HasFieldsEnclosedInQuotes = true;
                MyReader.Delimiters = new[] { ",", "\t" };

                while (!MyReader.EndOfData)
                {
                    currentRow = MyReader.ReadFields();

                    // Intersect yields distinct matching names, so 7 means every old header is
                    // present; lines before a recognised header are skipped, and once a header
                    // matches, the inner loop reads to the end of the file.
                    if (currentRow.Intersect(oldCSVHeader).Count() == 7)        // number of headers matched
                    {
                        while (!MyReader.EndOfData)
                        {
                            try
                            {
                                currentRow = MyReader.ReadFields();

                                // Lines whose first field is not a date in an accepted format are
                                // skipped without counting as errors.
                                if (DateTime.TryParseExact(currentRow[0].Trim(), myDateFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dateValue))
                                {
                                    if (FITID.ContainsKey(dateValue))
                                        FITID[dateValue]++;
                                    else
                                        FITID.Add(dateValue, 1);

                                    DataRow row = table.NewRow();
                                    row["Date"] = dateValue;
                                    // The FITID joins the date as yyyyMMdd with a three-digit day
                                    // counter, so the third transaction on a date ends in "003".
                                    row["FITID"] = "FITID" + Strings.Format(dateValue,"yyyyMMdd") + FITID[dateValue].ToString("D3");
                                    row["Memo"] = currentRow[1].Trim();
                                    row["Payee"] = currentRow[2].Trim();
                                    // When Money Out is empty or zero, Money In is used as is;
                                    // otherwise Money Out is negated. Money Out "12.50" gives
                                    // -12.5, while Money Out "0" with Money In "100" gives 100.
                                    row["Amount"] = double.Parse(string.IsNullOrEmpty(currentRow[4].Trim()) || double.Parse(currentRow[4].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) == 0 ? currentRow[5].Trim() : currentRow[4].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) * (string.IsNullOrEmpty(currentRow[4].Trim()) || double.Parse(currentRow[4].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) == 0 ? 1 : -1);
                                    // A zero amount is marked DEBIT, since only amounts strictly
                                    // above zero count as credits.
                                    row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                                    // Only a three-character code replaces the default currency;
                                    // blank or longer values fall back to it.
                                    row["Currency"] = !string.IsNullOrEmpty(currentRow[3].Trim()) && currentRow[3].Trim().Length == 3 ? currentRow[3].Trim() : defCurrency;
                                    table.Rows.Add(row);

                                    // The strict comparison keeps the balance of the first line
                                    // met on the latest date, so later lines on that same date do
                                    // not overwrite it.
                                    if (lastDay.ToOADate() < dateValue.ToOADate())
                                    {
                                        lastDay = dateValue;
                                        lastBalance = double.Parse(currentRow[6].Trim(), System.Globalization.CultureInfo.InvariantCulture);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                //move to next line, while 'eating' the line in the process
                                errorLines++;
                            }
                        }

                    }
                    else if (currentRow.Intersect(newCSVHeader).Count() == 8)
                    {
                        while (!MyReader.EndOfData)
                        {
                            try
                            {
                                currentRow = MyReader.ReadFields();

                                // modern new import file type

                                if (DateTime.TryParseExact(currentRow[1].Trim(), myDateFormat, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dateValue))
                                {
                                    // The new layout takes its date from ValueDate (field 1), not
                                    // BookingDate.
                                    DataRow row = table.NewRow();
                                    row["Date"] = dateValue;
                                    // The bank's Transaction Reference becomes the FITID directly,
                                    // so no per-day counter is used here.
                                    row["FITID"] = currentRow[3].Trim();
                                    // split memo and reference
                                    row["Memo"] = currentRow[5].Trim();
                                    row["Reference"] = currentRow[2].Trim();
                                    row["Payee"] = currentRow[4].Trim();
                                    // The single Money In/Out field is already signed and is
                                    // parsed with British number conventions.
                                    row["Amount"] = decimal.Parse(currentRow[6].Trim(), System.Globalization.NumberStyles.Any, new System.Globalization.CultureInfo("en-GB"));
                                    row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0  ? "CREDIT" : "DEBIT" ;
                                    table.Rows.Add(row);

                                    if (lastDay.ToOADate() < dateValue.ToOADate())
                                    {
                                        lastDay = dateValue;
                                        // Balance sits in field 7 in this layout.
                                        lastBalance = double.Parse(currentRow[7].Trim(), System.Globalization.CultureInfo.InvariantCulture);
                                    }
                                }

                            }
                            catch (Exception ex)
                            {
                                //move to next line, while 'eating' the line in the process
                                errorLines++;
                            }
                        }

                    }
                }
            }

            // The message reports how many lines threw, whether or not others were imported;
            // returning null tells the caller nothing was imported.
            if (table.Rows.Count == 0 || errorLines > 0)
                MessageBox.Show("Error processing " + errorLines.ToString() + " transactions.", table.Rows.Count == 0 ? "File does not contain any transactions." : "Errors loading file.");
            // Null rather than an empty dictionary signals that nothing was imported.
            if (table.Rows.Count == 0)
            {
                return null;
            }

            progress.Text = "Ready ... ";
            // Only the default view is sorted; the rows in the table keep file order.
            table.DefaultView.Sort = "Date, FITID ASC";

            accRow = accountTable.NewRow();
            // Values are positional, so they must follow the column order of the caller's account
            // table: two account identifiers, type, currency, then the latest balance.
            accRow.ItemArray = new object[] {
                defAccount,
                defAccount,
                "Current / Checking",
                defCurrency,
                lastBalance
            };
            accountTable.Rows.Add(accRow);

            // Rows with "Closing" in their FITID are left out, and the remaining values of column
            // index 1 are sorted so First and Last give the date range.
            List<DateTime> sortDates = table.Rows.Cast<DataRow>().
                Where(x => x["FITID"].ToString().Contains("Closing") == false).
                Select(x => Conversions.ToDate(x[1])).
                OrderBy(q => q).ToList();
            // Returned keys tell the caller the period covered and that the account is a
            // single-currency current account with no exchange rates or account number.
            result = new Dictionary<string, object>
            {
                { "startDate", sortDates.First() },
                { "endDate", sortDates.Last() },
                { "rates", null }, // or ExchRate create, ignored if not a currency account
                { "acType", "CR" },
                { "multiCurrency", false }, // create a multicurrency account name with 3 char currency ISO e.g., Account Details - CCY
                { "accountNumber", null } // account number

            };

            return result;
        }

        #region Label

        /// <summary>
        /// Builds a fixed-size, text-only button whose Tag carries the version string passed in
        /// args["version"].
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            
            // update item Text as ID CUSTOMISE
            // update item Tag as version CUSTOMISE
            // update item Size CUSTOMISE for Button, not to erase anything outside box

            ToolStripButton lastImport = new ToolStripButton()
            {
                Text = "Metro (UK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false, // padding ignored if false
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };

            // A new button is created on each call, so callers own and place the returned
            // instance.
            return lastImport;
        }
        #endregion

    }
}
