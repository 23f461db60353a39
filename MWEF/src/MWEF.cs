/*
 * Imports a payments CSV, chosen through a file dialog, into a transaction table that the caller
 * supplies, then adds one account row for each distinct account and returns import metadata.
 * LoadFile reads every args entry first. It turns each parsed line into a credit row and a fee
 * row, tallies per-line exceptions by message, and shows them in one message box at the end. Both
 * tables belong to the caller and are changed in place, and the status label serves as progress
 * output. GetButton builds the toolbar button for this importer.
 */
using System;
using System.IO;
using System.Data;
using System.Text;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using System.Globalization;

namespace MWEF
{
    public class MWEF : IBasicInterface
    {
        public bool ownDialog;

        public MWEF()
        {
            ownDialog = true;
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // All eight keys must be present with these types; a missing key or a wrong type
            // throws before any dialog opens.
            var table = (DataTable)args["table"];
            var fileName = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var AccountsT = (DataTable)args["accounts"];
            var dFormat = Conversions.ToString(args["dateFormat"]);
            var defAcc = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];

            DateTime dt = DateTime.MinValue;

            // Amounts are parsed with en-US rules, so "$1,234.50" under NumberStyles.Currency
            // gives 1234.5 whatever the machine's culture is.
            var culture = CultureInfo.GetCultureInfo("en-US");

            // Maps each distinct exception message to the number of lines that raised it.
            var errors    = new Dictionary<string, int>();
            // Distinct transaction dates in the order they are first seen; the first and last
            // become the returned range.
            var dateArray = new List<DateTime>();

            string[] csvRow = Array.Empty<string>();

            progress.Text = @"Loading GoCardless CSV file...";

            using (var line = new OpenFileDialog())
            {
                line.Title = @"Select GoCardless CSV file";
                line.Filter = @"CSV Files (*.csv)|*.csv;";

                if (line.ShowDialog() == DialogResult.OK)
                {
                    // Both tables are cleared only after a file is chosen; cancelling returns null.
                    table.Rows.Clear();
                    AccountsT.Rows.Clear();

                    // Fields are comma-separated, may be quoted, and are decoded with code page
                    // 1252.
                    using (var withBlock = new Microsoft.VisualBasic.FileIO.TextFieldParser( line.FileName,Encoding.GetEncoding(1252))
                        {
                            HasFieldsEnclosedInQuotes = true,
                            Delimiters = new[] { "," }
                        })
                    {
                        while (!withBlock.EndOfData)
                        {
                            try
                            {
                                // Read Current Line.
                                csvRow = withBlock.ReadFields();

                                // With "Default", column 3 must match yyyy-M-dd HH:mm:s in the
                                // invariant culture; otherwise the caller's pattern is used with
                                // the current culture. A line whose date fails, such as a header
                                // row, is skipped without counting as an error.
                                bool parsed = dFormat == "Default"
                                    ? DateTime.TryParseExact(csvRow[3].Trim(), new[] { "yyyy-M-dd HH:mm:s" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt)
                                    : DateTime.TryParseExact(csvRow[3].Trim(), dFormat, null, DateTimeStyles.None, out dt);

                                if (parsed)
                                {
                                    DataRow row;
                                    
                                    row = table.NewRow();

                                    row["Date"] = dt;
                                    row["Memo"] = csvRow[4].Trim();

                                    // Column 11 is the credit amount, and column 0 becomes FITID
                                    // so each row keeps its source identifier.
                                    row["Amount"] = double.Parse(csvRow[11].Trim(), NumberStyles.Currency, culture);
                                    row["TRNTYPE"] = "CREDIT";
                                    row["Reference"] = csvRow[4].Trim();
                                    row["FITID"] = csvRow[0].Trim();
                                    row["Account"] = csvRow[12].Trim();
                                    row["Currency"] = csvRow[2].Trim();

                                    table.Rows.Add(row);

                                    if (!dateArray.Contains(dt))
                                    {
                                        dateArray.Add(dt);
                                    }

                                    // Each parsed line also yields a fee row with the same date,
                                    // reference, account and currency.
                                    row = table.NewRow();

                                    row["Date"] = dt;
                                    row["Memo"] = string.Format("Fees for transaction {0}", csvRow[0].Trim());
                                    // Column 7 is negated, so a fee of 1.50 is stored as -1.5; the
                                    // _FEE suffix keeps this FITID distinct from the credit row's.
                                    row["Amount"] = double.Parse(csvRow[7].Trim(), NumberStyles.Currency, culture) * -1;
                                    row["TRNTYPE"] = "FEE";
                                    row["Reference"] = csvRow[4].Trim();
                                    row["FITID"] = string.Format("{0}_FEE", csvRow[0].Trim());
                                    row["Account"] = csvRow[12].Trim();
                                    row["Currency"] = csvRow[2].Trim();

                                    table.Rows.Add(row);
                                }
                            }
                            catch (Exception e)
                            {
                                // A failing line, for example one with too few columns or an
                                // unparseable amount, is tallied here and the loop continues; if
                                // only the fee amount fails, that line's credit row has already
                                // been added.
                                if (errors.ContainsKey(e.Message))
                                {
                                    errors[e.Message] += 1;
                                }
                                else
                                {
                                    errors.Add(e.Message, 1);
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Cancelling returns null before either table is touched, and the status label
                    // keeps its loading text.
                    return null;
                }
            }

            // Reached when every line was skipped or failed.
            if (table.Rows.Count == 0)
            {
                progress.Text = @"ERROR: File does not contain any transactions.";

                return null;
            }

            try
            {
                // Only DefaultView is sorted; the Rows collection keeps file order, and the
                // accountNumber lookup below reads it in that order.
                table.DefaultView.Sort = "Date, FITID ASC";
                
                foreach (var account in table.Rows.Cast<DataRow>().Select(w => w["Account"]).Distinct().ToList())
                {
                    var acc = Conversions.ToString(account);
                    // Values fill the accounts table's columns by position: the account string
                    // twice, a fixed type, the caller's currency and the balance, so a credit of
                    // 100 plus a fee of -2 gives 98.
                    var row = AccountsT.NewRow();

                    // The balance is the sum of this account's rows only.
                    row.ItemArray = new object[] { acc, acc, "Current / Checking", currency, table.Rows.Cast<DataRow>().Where(w => Conversions.ToString(w["Account"]) == acc).Select(w => Conversions.ToDouble( w["Amount"])).Sum() };

                    AccountsT.Rows.Add(row);
                }

                progress.Text = @"Ready ...";

                if (errors.Count > 0)
                {
                    {
                        var withBlock = new
                        {
                            r = new StringBuilder()
                        };

                        // Each message is followed by its count in parentheses, one per line, so a
                        // message seen three times ends with (3).
                        Array.ForEach(errors.Keys.ToArray(), x => withBlock.r.Append(x + " (" +  Conversions.ToString(errors[x]) + ")\r\n"));
                        MessageBox.Show(withBlock.r.ToString(),"Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                        withBlock.r.Length = 0;
                    }
                }

                // dateArray has at least one entry here because at least one row was added.
                // startDate and endDate are the first and last distinct dates in file order, not a
                // minimum and maximum.
                return new Dictionary<string, object>{
                    {"startDate",dateArray.First()},
                    {"endDate", dateArray.Last ()},
                    {"acType","CR"},
                    {"multiCurrency",false},
                    {"accountNumber",table.Rows.Cast<DataRow>().Select(x => x["Account"]).FirstOrDefault()},
                    {"balances",balances}
                };

            }
            catch (Exception)
            {
                // Any exception while building accounts or the result returns null, and the tables
                // keep the rows already added.
                return null;
            }
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Tag carries the caller's version string, and AutoSize is off so the fixed 140 by 35
            // size holds.
            return new ToolStripButton
            {
                Text = "GoCardless",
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
