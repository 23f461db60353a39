/*
 * Imports a bank's comma-separated statement export into caller-supplied DataTables and reports
 * the imported date range. LoadFile takes its inputs from the args dictionary and clears the
 * transaction and account tables. It takes the account number from the file's first line. It then
 * turns each dated line into a transaction row with a signed amount, a type and a per-day
 * sequential FITID, and writes the first readable balance into a single account row. Error
 * messages gathered along the way are counted and shown together in one message box after parsing.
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
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Cooperative
{
    public class Cooperative: IBasicInterface
    {
        public Cooperative()
        {
        }

        /// <summary>
        /// Every key read below must be present in args, or the indexer throws before any table is
        /// touched. Returns null when no transaction is stored; otherwise returns the earliest and
        /// latest transaction dates plus fixed account metadata.
        /// </summary>
        public System.Collections.Generic.Dictionary<string, object> LoadFile(System.Collections.Generic.Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];

            // Counts the transactions seen for each date; the running count becomes the
            // three-digit suffix of each FITID.
            Dictionary<System.DateTime, int> dictionary = new Dictionary<System.DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];

            // SOURCE FILE: SPIN TO MEMORY ===============================================
            table.Rows.Clear();
            // Both tables are emptied, so each load replaces earlier contents rather than
            // appending to them.
            accounts.Rows.Clear();

            string[] csvFields = null;
            DataRow csvNewRow = null;
            System.DateTime d = DateTime.MinValue;
            Dictionary<string, int> errorCounts = new Dictionary<string, System.Int32>();
            string acNo = "1234567890";
            decimal balance=default;

            // en-GB reads dates day-first, and with NumberStyles.Any it also accepts the pound
            // sign and thousands separators in amounts.
            CultureInfo culture = CultureInfo.GetCultureInfo("en-GB");

            String[] dateFormats = new[] { "d/M/yyyy" };
            var properties = new[]
                                 {
                                     "Date processed",
                                     "Description",
                                     "Amount",
                                 };
            using (var csv =
                        new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
            {
                csv.HasFieldsEnclosedInQuotes = true;
                csv.Delimiters = new[] { "," };

                while (!csv.EndOfData)
                {
                    try
                    {
                        // On the parser's first line, the whole line is consumed as text and the
                        // account number is whatever follows its last colon. ReadFields below then
                        // reads the following line in the same pass. A line with no colon yields
                        // the whole trimmed line.
                        if (csv.LineNumber == 1)
                        {
                            acNo = csv.ReadLine().Split(':').Last().Trim(); //first line in file holds the account number
                        }
                        csvFields = csv.ReadFields();
                        // Lines whose first field is not a date, such as column headers, are
                        // skipped; en-GB parsing is tried first, then the exact d/M/yyyy pattern.
                        if (!(DateTime.TryParse(csvFields[0].Trim(), culture, DateTimeStyles.None, out d) || DateTime.TryParseExact(csvFields[0].Trim(), dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out d))) continue;
                        decimal amt=default;
                        try
                        {
                            // The amount is taken from column 3 when that cell is filled,
                            // otherwise from column 4.
                            amt = decimal.Parse((string.IsNullOrEmpty(csvFields[3].Trim()) ? csvFields[4].Trim() : csvFields[3].Trim()).Trim(), System.Globalization.NumberStyles.Any, culture);
                            // The per-date count rises before the code knows whether the row is
                            // kept, so a zero-amount line still uses up a sequence number.
                            if (dictionary.ContainsKey(d))
                            {
                                dictionary[d] = dictionary[d] + 1;
                            }
                            else
                            {
                                dictionary.Add(d, 1);
                            }
                            csvNewRow = table.NewRow();
                            csvNewRow["Date"] = d;
                            csvNewRow["Account"] = acNo;
                            csvNewRow["Memo"] = Regex.Replace(csvFields[1].Trim(), @"\s+", " "); // remove duplicate spaces
                            // Example: the second counted line dated 5 March 2021 gets
                            // FITID20210305002.
                            csvNewRow["FITID"] = "FITID" + Strings.Format(d, "yyyyMMdd") + dictionary[d].ToString("D3");
                            // A value from column 3 is negated and one from column 4 keeps its
                            // sign; for example, 12.50 in column 3 is stored as -12.50 with
                            // TRNTYPE DEBIT.
                            csvNewRow["Amount"] = decimal.Multiply(amt, new decimal(string.IsNullOrEmpty(csvFields[3].Trim()) ? 1 : -1)); //debit or credit
                            csvNewRow["TRNTYPE"] = Conversions.ToDecimal(csvNewRow["Amount"]) > decimal.Zero ? "CREDIT" : "DEBIT";
                            if (!string.IsNullOrEmpty(csvFields[2].Trim()))
                            {
                                csvNewRow["Reference"] = csvFields[2].Trim();
                            }
                        }
                        catch (Exception ex)
                        {
                            // A dated line whose amount cannot be read is counted in the error report.
                            if (errorCounts.ContainsKey(ex.Message))
                                errorCounts[ex.Message] = errorCounts[ex.Message] + 1; else errorCounts.Add(ex.Message, 1);
                        }

                        try
                        {
                            // Zero amounts are not stored, and any exception from reading or
                            // adding the row is discarded.
                            if (decimal.Compare(Conversions.ToDecimal(csvNewRow["Amount"]), decimal.Zero) != 0)
                            {
                                table.Rows.Add(csvNewRow);
                            }
                        }
                        catch (Exception)
                        {
                        }

                        // The balance comes from column 5 of the first line processed while it is
                        // still zero, so a line whose balance reads as zero lets a later line
                        // supply it. A parse failure here falls to the outer catch after the row
                        // has already been added.
                        if (Convert.ToDouble(balance) == 0.0)
                            balance = Conversions.ToDecimal(csvFields[5].Trim());
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            // With no stored transactions, the caller gets null and only the status label explains
            // why.
            if (table.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            try
            {
                DataRow newAccount = accounts.NewRow();
                // Values are assigned by position, so their order must match the accounts table's
                // columns; an exception from the assignment is counted in the error report.
                newAccount.ItemArray = new object[] { acNo, acNo, "Current / Checking", currency, Conversions.ToString(balance), 1 };
                accounts.Rows.Add(newAccount);
            }
            catch (Exception ex)
            {
                if (errorCounts.ContainsKey(ex.Message))
                    errorCounts[ex.Message] = errorCounts[ex.Message] + 1; else errorCounts.Add(ex.Message, 1);
            }

            // Sorting by Date then FITID keeps same-day transactions in file order, because the
            // FITID suffix grows with each line.
            table.DefaultView.Sort = "Date, FITID ASC";
            progress.Text = "Ready ...";

            if (errorCounts.Count > 0)
            {
                StringBuilder errors = new StringBuilder();
                // Each distinct message is listed once, followed by the number of times it
                // occurred.
                Array.ForEach(errorCounts.Keys.ToArray(), x => errors.Append(x + " (" + Conversions.ToString(errorCounts[x]) + ")\r\n"));
                MessageBox.Show(errors.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                errors.Length = 0;
            }

            // date range of imported transactions
            var sortedList = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow) (x))["Date"])).OrderBy(q => q).ToList();

            // The table is non-empty at this point, so First and Last give the earliest and latest
            // transaction dates.
            return new Dictionary<string, object>()
            {
                {
                    "startDate", sortedList.First()
                },
                {
                    "endDate", sortedList.Last()
                },
                {
                    "acType", "CC"
                },
                {
                    "multiCurrency", false
                },
                {
                    "accountNumber", null
                }
            };
        }

        /// <summary>
        /// Builds a fixed-size, text-only toolbar button whose Tag carries the caller's version
        /// string; args must contain a "version" key.
        /// </summary>
        public ToolStripButton GetButton(System.Collections.Generic.Dictionary<string, object> args)
        {
            ToolStripButton button = new ToolStripButton();
            button.Text = "Cooperative Bank";
            button.DisplayStyle = ToolStripItemDisplayStyle.Text;
            button.Tag = Conversions.ToString(args["version"]);
            button.Size = new Size(140, 35);
            button.AutoSize = false;
            button.ForeColor = Color.Transparent;
            button.AutoToolTip = false;
            return button;
        }
    }
}
