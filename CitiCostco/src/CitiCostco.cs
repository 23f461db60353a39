/*
 * Reads a comma-separated credit card export into the caller's transaction table and adds one
 * summary row to the caller's accounts table. LoadFile takes all its inputs from an argument
 * dictionary and writes errors and a ready message to a status label. Each row with a parseable
 * date becomes a transaction with a per-day sequence identifier, a sign-flipped amount, a cleaned
 * memo and a derived payee. Rows that fail are tallied by error message and shown in one dialog
 * after the whole file is read. GetButton builds the toolbar button for this importer.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;

using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace CitiCostco
{
    public class CitiCostco : IBasicInterface
    {
        /// <summary>
        /// Every key read below must be present in args, because the dictionary indexer throws on a
        /// missing key; the null-conditional calls only cover values that are null.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            //Initialize
            Dictionary<string, int> errorCount = new Dictionary<string, int>();
            // Counts the rows seen so far for each transaction date, giving each row a sequence
            // number within its day for the FITID.
            Dictionary<DateTime, int> recountFITID = new Dictionary<DateTime, int>();

            //Extract
            DataTable dt = (DataTable)args["table"];
            string filePath = args["filePath"].ToString();
            string currencyName = args["currency"]?.ToString();
            DataTable dtAccounts = (DataTable)args["accounts"];
            string dateFormat = args["dateFormat"]?.ToString();
            DataTable dtPayeeRegex = (DataTable)args["payeeTable"];
            Dictionary<string, Dictionary<DateTime, decimal>> FXDictionary = (Dictionary<string, Dictionary<DateTime, decimal>>)args["FXDictionary"];
            string defAccount = args["defAccount"]?.ToString();
            ToolStripStatusLabel progressBar = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // Whitespace-only paths also fail here. The error text goes to the status label, and
            // null is returned before either table is touched.
            if (string.IsNullOrEmpty(filePath.Trim()) || !File.Exists(filePath.Trim()))
            {
                progressBar.Text = String.Format("ERROR: {0}", string.IsNullOrEmpty(filePath.Trim()) ? "Empty file path provided." : string.Concat("File not found: ", filePath));
                return null;
            }

            // Both tables are emptied first, so each load replaces earlier results rather than
            // adding to them.
            dt.Rows.Clear();
            dtAccounts.Rows.Clear();

            using (TextFieldParser parser = new TextFieldParser(@filePath, Encoding.GetEncoding(1252)))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };

                while (!parser.EndOfData)
                {
                    try
                    {
                        // LineNumber is the line about to be read, so the first pass discards the
                        // header and then reads the first data row in the same iteration.
                        if (parser.LineNumber == 1) parser.ReadFields();

                        //Process row
                        string[] fields = parser.ReadFields();

                        //Check if it is correct row
                        if (fields.Count() >= 6)
                        {
                            // Rows whose second field is not a date in either pattern, such as
                            // blank or summary lines, are skipped without counting as errors. The
                            // invariant culture keeps the slash as the date separator.
                            if (DateTime.TryParseExact(fields[1].Trim(), new[] { "M/dd/yyyy", "M/d/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime transDate)) //Date is valid
                            {
                                if (!recountFITID.ContainsKey(transDate))
                                    recountFITID.Add(transDate, 1);
                                else recountFITID[transDate] += 1;

                                DataRow newRow = dt.NewRow();
                                // The flag is true for any status other than exactly Cleared,
                                // compared case-sensitively after trimming.
                                newRow["cb"] = !fields[0].Trim().Equals("Cleared");
                                newRow["Date"] = transDate;
                                // The sequence is padded to three digits, so the second row on a
                                // given day yields FITID, then the date as yyyyMMdd, then 002.
                                newRow["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(transDate, "yyyyMMdd"), recountFITID[transDate]);
                                // The fourth field is used unless it is blank, in which case the
                                // fifth is used. The sign is flipped, so an issuer amount of 25.00
                                // is stored as -25.00. A row with neither is counted as an error
                                // by the FormatException catch below.
                                newRow["Amount"] = decimal.Parse(fields[string.IsNullOrEmpty(fields[3].Trim()) ? 4 : 3].Trim()) * -1;
                                newRow["Memo"] = Regex.Replace(fields[2].Trim(), "\\s+", " ");
                                // Payee is the text after the last asterisk, or else the text
                                // before the first hash, or else the whitespace-collapsed
                                // description; the rule is the same whether or not the amount is
                                // positive.
                                newRow["Payee"] = (Convert.ToDouble(newRow["Amount"]) > 0) ? (fields[2].Contains("*") ? fields[2].Split('*').Last().Trim() :
                                    (fields[2].Contains("#") ? fields[2].Split('#').First().Trim() : newRow["Memo"].ToString())) :
                                    (fields[2].Contains("*") ? fields[2].Split('*').Last().Trim() :
                                   (fields[2].Contains("#") ? fields[2].Split('#').First().Trim() : Regex.Replace(fields[2].Trim(), "\\s+", " ").ToString()));
                                newRow["Account"] = defAccount;
                                newRow["Currency"] = currencyName;
                                // Only a strictly positive stored amount is CREDIT. Zero is DEBIT,
                                // and so is a charge of 25.00, which is stored as -25.00.
                                newRow["TRNTYPE"] = (decimal.Compare(Convert.ToDecimal(newRow["Amount"]), decimal.Zero) > 0) ? string.Intern("CREDIT") : string.Intern("DEBIT");

                                dt.Rows.Add(newRow);
                            }
                        }
                    }
                    catch (MalformedLineException ex)
                    {
                        // Failures are grouped by exception message, so identical errors become
                        // one entry with a count. The row is dropped and the loop continues.
                        if (!errorCount.ContainsKey(ex.Message))
                            errorCount.Add(ex.Message, 1);
                        else errorCount[ex.Message] += 1;
                    }
                    catch (FormatException ex)
                    {
                        if (!errorCount.ContainsKey(ex.Message))
                            errorCount.Add(ex.Message, 1);
                        else errorCount[ex.Message] += 1;
                    }
                    catch (ArgumentNullException ex)
                    {
                        if (!errorCount.ContainsKey(ex.Message))
                            errorCount.Add(ex.Message, 1);
                        else errorCount[ex.Message] += 1;
                    }
                    catch (ArgumentException ex)
                    {
                        if (!errorCount.ContainsKey(ex.Message))
                            errorCount.Add(ex.Message, 1);
                        else errorCount[ex.Message] += 1;
                    }
                    catch (ConstraintException ex)
                    {
                        if (!errorCount.ContainsKey(ex.Message))
                            errorCount.Add(ex.Message, 1);
                        else errorCount[ex.Message] += 1;
                    }
                    catch (NoNullAllowedException ex)
                    {
                        if (!errorCount.ContainsKey(ex.Message))
                            errorCount.Add(ex.Message, 1);
                        else errorCount[ex.Message] += 1;
                    }
                }
            }

            // The error summary appears whether or not other rows were loaded.
            if (errorCount.Count > 0)
                MessageBox.Show(string.Format("Error(s) processing {0} transaction{1}. Error messages:{2}{3}{4}",
                    errorCount.Count,
                    errorCount.Count > 0 ? "s" : string.Empty,
                    Environment.NewLine, Environment.NewLine,
                    string.Join(Environment.NewLine, errorCount.Keys.Select(x => x + " => " + errorCount[x]).ToArray())),
                    "Error(s) parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Error);

            if (dt.Rows.Count > 0)
            {
                List<DateTime> wtf;

                //Create Account entry
                try
                {
                    // Only the default view is sorted, and the Rows collection keeps file order.
                    // That is why the dates are sorted again separately below.
                    dt.DefaultView.Sort = "Date, FITID ASC";
                    var newRow = dtAccounts.NewRow();
                    // The default account fills the first two values. The balance is the sum of
                    // all non-null stored amounts, so charges make it negative. An
                    // ArgumentException while building or adding this row is swallowed, and the
                    // method still returns.
                    newRow.ItemArray = new object[]
                    { defAccount, defAccount, "Credit Card", currencyName, dt.Rows.Cast<object>().Select(x => (DataRow)x).Where(x => !Information.IsDBNull(x["Amount"])).Select(x => Convert.ToDecimal(x["Amount"])).Sum(),1
                    };
                    dtAccounts.Rows.Add(newRow);
                }
                catch (ArgumentException) { }

                // Reads the second column of each row as a date and sorts them ascending. The
                // table is non-empty here, so First and Last cannot throw.
                wtf = dt.Rows.Cast<object>().Select(x => Convert.ToDateTime(((DataRow)x)[1])).OrderBy(q => q).ToList();

                progressBar.Text = "Ready ...";

                // Reports the loaded date span, with the account type fixed as CC, a single
                // currency and no account number.
                return new Dictionary<string, dynamic> {
                { "startDate", wtf.First() }, { "endDate", wtf.Last() }, { "acType", "CC" }, { "multiCurrency", false }, {  "accountNumber", null }
                };
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// The button is fixed at 140 by 35 pixels with auto-size off, and it carries the supplied
        /// version string in its Tag.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            string version = args["version"]?.ToString();
            return new ToolStripButton
            {
                Text = "Citi Costco",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = version,
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
