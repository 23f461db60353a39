/*
 * Imports a semicolon- or comma-delimited bank export into DataTables supplied by the caller.
 * LoadFile first picks the delimiter from the first non-empty line. It then re-reads the file as
 * Windows-1252 with TextFieldParser and turns each record that starts with a d.M.yyyy date into a
 * transaction row with a generated FITID. Parse failures are counted by message and shown once at
 * the end. After that, account rows are added for the distinct accounts and the date range is
 * returned. GetButton builds the toolbar entry for this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace DanskDK
{
    public class DanskDK : IBasicInterface
    {
        public DanskDK()
        {
        }

        /// <summary>
        /// Reads its inputs from fixed keys in args, so a missing key throws KeyNotFoundException.
        /// Returns null when no transaction row was read.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Get parameters from args with explicit type conversions
            var table = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var accounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var errors = new Dictionary<string, int>();
            // Counts the rows seen for each date, so that FITIDs stay unique within a day.
            var nl = new Dictionary<DateTime, int>();
            var existing = (DataTable)args["payeeTable"];
            // Ends up holding the balance field of the last record whose balance parsed, and
            // becomes the account's balance.
            decimal bal = 0;

            // Clear existing data
            table.Rows.Clear();
            // Both output tables are emptied first, so each load replaces earlier results instead
            // of adding to them.
            accounts.Rows.Clear();

            const string FID = "1234567890";
            // The currency passed in is replaced, so every row and account is tagged DKK.
            currency = "DKK";

            string[] lines = null;
            DataRow row = null;
            DateTime tmpstr = DateTime.MinValue;
            errors = new Dictionary<string, int>();
            var ugkendt = new List<string>();
            decimal amount = 0;

            // Read first non-empty line to determine delimiter
            string sep = ",";
            using (StreamReader sr = new StreamReader(filePath))
            {
                try
                {
                    // On an empty file ReadLine returns null and Trim throws, so the catch leaves
                    // sep as a comma.
                    string tmp;
                    do
                    {
                        tmp = sr.ReadLine();
                    }
                    while (string.IsNullOrEmpty(tmp.Trim()));
                    
                    // A semicolon anywhere in that line selects semicolon; otherwise the delimiter
                    // is a comma.
                    sep = tmp.Trim().Contains(";") ? ";" : ",";
                }
                catch (Exception ex)
                {
                    // Ignore error if file empty or can't read
                }
            }

            // Parse CSV using Microsoft.VisualBasic.FileIO.TextFieldParser
            using (TextFieldParser reader = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                // Quoted fields let a memo contain the delimiter.
                reader.HasFieldsEnclosedInQuotes = true;
                reader.Delimiters = new string[] { sep };

                while (!reader.EndOfData)
                {
                    lines = reader.ReadFields();
                    progress.Text = "Loading Dralavel Bank file .... line: " + Conversions.ToString(reader.LineNumber);

                    // Check if first field is a date (d.M.yyyy)
                    if (DateTime.TryParseExact(lines[0].Trim(), "d.M.yyyy", null, System.Globalization.DateTimeStyles.AssumeLocal, out tmpstr))
                    {
                        // Header or summary records whose first field is not a d.M.yyyy date are
                        // skipped silently.
                        try
                        {
                            if (nl.ContainsKey(tmpstr))
                                nl[tmpstr]++;
                            else
                                nl.Add(tmpstr, 1);

                            // Danish number formatting applies, so "1.234,56" parses as 1234.56. A
                            // malformed value throws and the row is not added, but this date's
                            // counter has already advanced.
                            bal = decimal.Parse(lines[3], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("da-DK"));
                            amount = decimal.Parse(lines[2], System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("da-DK"));

                            row = table.NewRow();
                            row["Date"] = tmpstr;
                            // Builds the date as yyyyMMdd followed by the day's running count
                            // padded to three digits, so the second row on a date ends in 002.
                            row["FITID"] = "FITID" + Microsoft.VisualBasic.Strings.Format(tmpstr, "yyyyMMdd") + nl[tmpstr].ToString("D3");
                            row["Memo"] = lines[1].Trim();
                            row["Currency"] = currency;
                            // A negative amount is a debit; zero or positive is a credit.
                            row["TRNTYPE"] = amount < 0 ? "DEBIT" : "CREDIT";
                            row["Amount"] = amount;
                            // Every row gets the fixed FID, so uniqueAccounts below has a single
                            // entry.
                            row["Account"] = FID;

                            table.Rows.Add(row);
                        }
                        catch (Exception ex)
                        {
                            // Identical messages are merged into one entry with a count, so one
                            // message box reports every failure.
                            if (errors.ContainsKey(ex.Message))
                                errors[ex.Message]++;
                            else
                                errors.Add(ex.Message, 1);
                        }
                    }
                }
            } // reader is disposed here

            if (table.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }

            // Show errors
            if (errors.Count > 0)
            {
                var sb = new StringBuilder();
                Array.ForEach(errors.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                sb.Length = 0;
            }

            // Create account table
            row = accounts.NewRow();
            var uniqueAccounts = table.Rows.Cast<DataRow>()
                .Where(x => !Microsoft.VisualBasic.Information.IsDBNull(x["Account"]))
                .Select(x => Conversions.ToString(x["Account"]))
                .Distinct()
                .ToList();

            foreach (var acc in uniqueAccounts)
            {
                // Values in column order: account id twice, account type text, currency, balance
                // as a string, and 1.
                row.ItemArray = new object[] { acc, acc, "Current / Checking", currency, Conversions.ToString(bal), 1 };
                accounts.Rows.Add(row);
            }

            // Sort and compute date range
            table.DefaultView.Sort = "Date, FITID ASC";
            // Reads the column at index 1 of each row and sorts it ascending, so First and Last
            // give the range.
            var dates = table.Rows.Cast<DataRow>().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();

            progress.Text = "Ready ...";
            // Fixed values tell the host this is a single-currency import of type CC with no
            // account number.
            return new Dictionary<string, object>()
            {
                { "startDate", dates.First() },
                { "endDate", dates.Last() },
                { "acType", "CC" },
                { "multiCurrency", false },
                { "accountNumber", null }
            };
        }

        /// <summary>
        /// Tag carries args["version"]. The size is fixed because AutoSize is turned off.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "Dralavel Bank (DK)",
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
