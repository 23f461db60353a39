/*
 * Reads a bank export file of comma- or tab-separated fields into the caller's transaction table,
 * then fills the caller's accounts table with one row per account and its summed amount. LoadFile
 * receives every input and output through one argument dictionary: the tables it fills, the file
 * path, the currency, the date format, the default account and a status label. The first line read
 * decides which of two column layouts is used to parse the rest of the file. Each parsed row gets
 * a per-day identifier, a signed amount, a transaction type and sometimes a payee split from its
 * text. GetButton only builds a fixed toolbar button.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Drawing;
using System.Data;

namespace AugustBank
{
    /// <summary>
    /// Implements both interface members and keeps no fields, so each call works only on the
    /// objects passed in its arguments.
    /// </summary>
    public class AugustBank : IBasicInterface
    {
        public AugustBank()
        {
        }

        /// <summary>
        /// Returns null when no row was loaded; otherwise returns the earliest and latest
        /// transaction dates, with fixed values for the other keys. The caller's tables are changed
        /// in place, and both are emptied first, so their earlier contents are lost even when the
        /// file yields nothing.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Every key read below must be present and hold the cast type, or the lookup or cast
            // throws before anything is cleared.
            DataTable data = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accountsTable = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            IEnumerable<object> payees = ((DataTable)args["payeeTable"]).Rows.Cast<object>();
            IEnumerable<string> payeeList = payees.Select(x => Conversions.ToString(((DataRow)x)["NAME"]));

            // DateCount counts rows per calendar date across the whole file and supplies the FITID
            // sequence number. badRecords counts rows that parsed a date but then threw.
            DateTime dat = DateTime.MinValue;
            Dictionary<DateTime, int> DateCount = new Dictionary<DateTime, int>();
            int badRecords = 0;
            // With the "Default" setting both month/day/year forms are tried, so single-digit and
            // zero-padded months and days both parse. Any other setting is used as the only exact
            // format.
            string[] fmt = dateFormat.Equals("Default") ? new string[] { "M/d/yyyy", "MM/dd/yyyy" } : new string[] { dateFormat };

            data.Rows.Clear();
            accountsTable.Clear();
            // Column defaults fill any value not set below. The second layout never sets Account,
            // so all of its rows take defAccount, and every row takes the given currency.
            data.Columns["Currency"].DefaultValue = currency;
            data.Columns["Account"].DefaultValue = defAccount;

            // Code page 1252 is used for decoding, and quoted fields may contain the comma or tab
            // delimiters.
            using (var parser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { ",", "\t" };
                string[] fields = null;

                // Each branch below reads to the end of the data, so only the first line is ever
                // tested as a header and this loop body runs once.
                while (!parser.EndOfData)
                {
                    fields = parser.ReadFields();

                    // Intersect yields the distinct header names found in the line, so 10 means
                    // all ten are present, in any order and next to any extra columns. The indexes
                    // used below still assume the listed order.
                    if (new[] { "Record Type", "Account Number", "Account Name", "Date", "Credit Amount", "Debit Amount", "Code", "Description", "Reference", "Memo" }.Intersect(fields).Count() == 10)
                    {

                        while (!parser.EndOfData)
                        {
                            fields = parser.ReadFields();

                            // Rows with three or fewer fields, or whose fourth field is not a date
                            // in the chosen format, are skipped and are not counted as bad
                            // records.
                            if (fields.Length > 3 && DateTime.TryParseExact(fields[3].Trim(), fmt, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dat))
                            {
                                try
                                {
                                    // The count is raised before the row is built, so the first
                                    // row for a date gets 1 and the third gets 3.
                                    if (DateCount.ContainsKey(dat))
                                    {
                                        Dictionary<DateTime, int> dict = DateCount;
                                        DateTime key = dat;
                                        dict[key] = checked(dict[key] + 1);
                                    }
                                    else
                                    {
                                        DateCount.Add(dat, 1);
                                    }
                                    DataRow row = data.NewRow();
                                    row["Date"] = dat;
                                    // The FITID is the date as yyyyMMdd followed by the per-date
                                    // count padded to three digits. For example, the second row on
                                    // a day gives FITID, then the eight date digits, then 002.
                                    row["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(dat, "yyyyMMdd"), DateCount[dat]);
                                    row["Memo"] = fields[9].Trim();
                                    row["Reference"] = fields[8].Trim();
                                    row["Account"] = fields[1].Trim();
                                    // A credit field that is blank or parses to zero makes the row
                                    // a debit, and the debit field is parsed and negated. For
                                    // example, a blank credit and a debit of 25.00 give -25, while
                                    // a credit of 100.50 gives 100.50 whatever the debit holds.
                                    // NumberStyles.Any with the invariant culture accepts signs,
                                    // thousands separators and parentheses. Non-numeric text
                                    // throws, and the row is counted as bad.
                                    row["Amount"] = double.Parse(string.IsNullOrEmpty(fields[4].Trim()) || double.Parse(fields[4].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) == 0 ? fields[5].Trim() : fields[4].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) * (string.IsNullOrEmpty(fields[4].Trim()) || double.Parse(fields[4].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) == 0 ? -1 : 1);
                                    // Zero counts as DEBIT. The code field below replaces this
                                    // default only on an exact match, and unmatched codes keep
                                    // CREDIT or DEBIT.
                                    row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                                    switch (fields[7].Trim())
                                    {
                                        case "CHECK":
                                            row["TRNTYPE"] = "CHECK";
                                            break;
                                        case "EXPRESS DEPOSIT":
                                            row["TRNTYPE"] = "DEP";
                                            break;
                                        case "ACH WITHDRAWAL":
                                        case "ACH DEPOSIT":
                                            row["TRNTYPE"] = fields[7].Trim().Equals("ACH DEPOSIT") ? "DEP" : "PAYMENT";
                                            break;
                                        case "TRANSFER":
                                            row["TRNTYPE"] = "XFER";
                                            break;
                                        case "INTEREST PAYMENT":
                                            row["TRNTYPE"] = "INT";
                                            break;
                                        case "SERVICE CHARGE FEE":
                                            row["TRNTYPE"] = "FEE";
                                            break;
                                    }
                                    // Memo text longer than 17 characters is split. For negative
                                    // amounts the first 17 characters become the payee and the
                                    // full text stays as the memo. For zero or positive amounts
                                    // the payee is whatever follows the 17th character. Shorter
                                    // text leaves Payee unset.
                                    if (fields[9].Trim().Length > 17)
                                    {
                                        if (Conversions.ToDecimal(row["Amount"]) < 0)
                                        {
                                            row["Payee"] = fields[9].Trim().Substring(0, 17).Trim();
                                            row["Memo"] = fields[9].Trim();
                                        }
                                        else
                                        {
                                            row["Payee"] = fields[9].Trim().Substring(17).Trim();
                                        }
                                    }
                                    data.Rows.Add(row);
                                }
                                catch (Exception ex)
                                {
                                    // Any exception while building the row, such as too few fields
                                    // or an unparsable amount, drops that row before it is added.
                                    badRecords = checked(badRecords + 1);
                                }
                            }
                        }
                    }
                    else
                    {
                        // This is the second layout: date, description, credit, debit and an
                        // optional reference in the first five fields. The first line, already
                        // read for the header test, is not loaded.
                        while (!parser.EndOfData)
                        {
                            fields = parser.ReadFields();
                            if (DateTime.TryParseExact(fields[0].Trim(), fmt, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dat))
                            {
                                try
                                {
                                    if (DateCount.ContainsKey(dat))
                                    {
                                        Dictionary<DateTime, int> dict = DateCount;
                                        DateTime key = dat;
                                        dict[key] = checked(dict[key] + 1);
                                    }
                                    else
                                    {
                                        DateCount.Add(dat, 1);
                                    }
                                    DataRow row = data.NewRow();
                                    row["Date"] = dat;
                                    row["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(dat, "yyyyMMdd"), DateCount[dat]);
                                    row["Memo"] = fields[1].Trim();
                                    // Reference is read only when a fifth field exists.
                                    if (fields.Count() > 4)
                                        row["Reference"] = fields[4].Trim();
                                    // Same signed-amount rule as the first layout, using fields 2
                                    // and 3: for example, credit 0 and debit 40 give -40.
                                    row["Amount"] = double.Parse(string.IsNullOrEmpty(fields[2].Trim()) || double.Parse(fields[2].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) == 0 ? fields[3].Trim() : fields[2].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) * (string.IsNullOrEmpty(fields[2].Trim()) || double.Parse(fields[2].Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) == 0 ? -1 : 1);
                                    row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                                    // Type overrides come from the description text: exact matches
                                    // for CHECK and EXPRESS DEPOSIT, and prefixes for TRANSFER and
                                    // INTEREST.
                                    if (fields[1].Trim().Equals("CHECK"))
                                        row["TRNTYPE"] = "CHECK";
                                    if (fields[1].Trim().Equals("EXPRESS DEPOSIT"))
                                        row["TRNTYPE"] = "DEP";
                                    if (fields[1].Trim().StartsWith("TRANSFER"))
                                        row["TRNTYPE"] = "XFER";
                                    if (fields[1].Trim().StartsWith("INTEREST"))
                                        row["TRNTYPE"] = "INT";
                                    // Same 17-character payee split as the first layout, taken
                                    // from the description.
                                    if (fields[1].Trim().Length > 17)
                                    {
                                        if (Conversions.ToDecimal(row["Amount"]) < 0)
                                        {
                                            row["Payee"] = fields[1].Trim().Substring(0, 17).Trim();
                                            row["Memo"] = fields[1].Trim();
                                        }
                                        else
                                        {
                                            row["Payee"] = fields[1].Trim().Substring(17).Trim();
                                        }
                                    }
                                    data.Rows.Add(row);
                                }
                                catch (Exception ex)
                                {
                                    badRecords = checked(badRecords + 1);
                                }
                            }
                        }
                    }
                }
            }

            // A message shows how many rows failed, whether or not others were added. When no rows
            // were added the caller gets null instead of a result dictionary.
            if (data.Rows.Count == 0 || badRecords > 0)
                MessageBox.Show("Error processing " + Conversions.ToString(badRecords) + " transactions.", data.Rows.Count == 0 ? "File does not contain any transactions." : "Errors loading file.");
            if (data.Rows.Count == 0)
            {
                return null;
            }

            // The status text is set only on success; the null return above leaves it unchanged.
            progress.Text = "Ready ... ";
            // Sorting by date, then FITID keeps same-day rows in file order, because the
            // zero-padded counter sorts correctly as text up to 999 rows per day.
            data.DefaultView.Sort = "Date, FITID ASC";

            // Distinct account values in first-seen order. In the second layout this is only
            // defAccount.
            var accountsList = data.Rows.Cast<object>().Select(x => (DataRow)x).Select(x => Conversions.ToString(x["Account"])).Distinct().ToList();

            foreach (var account in accountsList)
            {
                DataRow accountRow = accountsTable.NewRow();
                // The item array order must match the accounts table's columns: the account twice,
                // a fixed type label, the currency, and the decimal sum of that account's amounts.
                // For example, rows of 100.50 and -25 give 75.50.
                accountRow.ItemArray = new object[] { account, account, "Current / Checking", currency, data.Rows.Cast<object>().Select(x => (DataRow)x).Where(x => Conversions.ToString(x["Account"]).Equals(account)).Select(x => Conversions.ToDecimal(x["Amount"])).Sum() };
                accountsTable.Rows.Add(accountRow);
            }

            // Reads column index 1 as the date, so the table's second column must hold the date.
            // The sorted list supplies the earliest and latest dates returned below.
            var dates = data.Rows.Cast<object>().Where(x => !((DataRow)x)["FITID"].ToString().Contains("Closing")).Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();

            return new Dictionary<string, object> {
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
                "CR"
            },
            {
                "multiCurrency",
                false
            },
            {
                "accountNumber",
                null
            }
        };
        }

        /// <summary>
        /// Builds a text-only button held at 140 by 35 because AutoSize is off. Its Tag carries the
        /// version string from args.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "August Bank",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
