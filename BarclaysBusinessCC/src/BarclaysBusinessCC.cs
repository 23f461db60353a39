/*
 * Loads a comma-separated credit card export into transaction and account tables and supplies a
 * toolbar button for choosing this format. LoadFile takes all its inputs from the args dictionary.
 * It checks the header, parses each dated line into a row of the shared table t, and then rebuilds
 * the accounts table with one summary row per account number. Problems are reported through the
 * progress label and a null result, or through a message box of counted row errors. On success it
 * returns the date range and account type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using System.Linq;
using System.Text;
using System.Globalization;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.IO;

namespace BarclaysBusinessCC
{
    public class BarclaysBusinessCC : IBasicInterface
    {
        public BarclaysBusinessCC()
        {
            // Constructor
        }
        /// <summary>
        /// Builds a fixed-size, text-only button whose Tag holds args["version"] as a string; a
        /// missing "version" key throws KeyNotFoundException.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            ToolStripButton signedInBtn = new ToolStripButton
            {
                Text = "Barclays Business CC (UK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
            return signedInBtn;
        }
        /// <summary>
        /// Each args key read below must be present and of the cast type, or the method throws
        /// before touching the file.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Assign parameters to variables
            DataTable t = (DataTable)args["table"];
            string file = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];
            var countStats = new Dictionary<DateTime, int>();

            // Initialise
            DataRow row = null;
            string[] fields = null;
            DateTime transactionDate = DateTime.MinValue;
            DateTime transactionValueDate = DateTime.MinValue;
            var errors = new Dictionary<string, int>();
            var dates = new List<DateTime>();
            string type = "Credit Card";
            // The accounts table is cleared before the file is opened, so a rejected or empty file
            // still leaves it empty.
            accounts.Rows.Clear();

            // The file is read with the Windows-1252 code page.
            using (TextFieldParser parser = new TextFieldParser(file, Encoding.GetEncoding(1252)))
            {
                // Quoted fields may contain commas without splitting the field.
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { "," };

                fields = parser.ReadFields();
                // Intersect removes duplicates, so a count of 4 means each of the four names
                // appears somewhere in the header. Data fields are still read by fixed index
                // below, so the column positions matter too.
                if (fields != null && (fields.Intersect(new[] { "Cardholder Name", "Account Number", "Transaction Date", "Merchant Name" }).Count()) == 4)
                {
                    // t is cleared only after the header check passes, so a rejected file leaves
                    // earlier transactions in t.
                    t.Rows.Clear();
                    while (!parser.EndOfData)
                    {
                        // Any exception on a line, such as a short line or an amount that won't
                        // convert, drops that line and is tallied by message text while reading
                        // continues.
                        try
                        {
                            fields = parser.ReadFields();
                            // A row whose third field doesn't parse as a day/month/year date is
                            // skipped without being counted as an error. The invariant culture keeps
                            // "/" as the separator.
                            if (DateTime.TryParseExact(fields[2].ToString(), new string[] { "d/M/yyyy", "dd/M/yyyy", "dd/MM/yyyy", "d/MM/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out transactionDate))
                            {
                                if (!dates.Contains(transactionDate))
                                    dates.Add(transactionDate);
                                row = t.NewRow();
                                row["Account"] = fields[1].Trim();
                                row["Date"] = transactionDate;
                                if (DateTime.TryParseExact(fields[2].ToString(), new string[] { "d/M/yyyy", "dd/M/yyyy", "dd/MM/yyyy", "d/MM/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out transactionValueDate))
                                {
                                    row["valueDate"] = transactionValueDate;
                                }
                                else
                                {
                                    row["valueDate"] = transactionDate;
                                }
                                // With a blank field 12, an id is generated from the date and the
                                // row position. If two rows are already in t, the suffix is
                                // "-0003". The counter runs over the whole file, not per day.
                                row["FITID"] = String.IsNullOrEmpty(fields[12].Trim()) ? transactionDate.ToString("yyyyMMdd") + "-" + (t.Rows.Count + 1).ToString("0000") : fields[12].Trim();
                                // When both parts are blank, the memo is a single space.
                                row["Memo"] = String.Format("{0} {1}", fields[13].Trim(), fields[15].Trim());
                                row["Payee"] = fields[3].Trim();
                                // The file's sign is flipped. A charge of 12.50 becomes -12.50
                                // (DEBIT), and -3.00 becomes 3.00 (CREDIT). Zero is marked CREDIT
                                // because it is not below 0.
                                row["Amount"] = Conversions.ToDecimal(fields[4]) * -1;
                                row["Currency"] = fields[5].Trim();
                                row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) < 0 ? "DEBIT" : "CREDIT";
                                t.Rows.Add(row);
                            }
                        }
                        catch (Exception ex)
                        {
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message]++;
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }
                        }
                    }
                }
                else
                {
                    // Returning inside the using block still disposes the parser.
                    progress.Text = "ERROR: File does not contain the expected columns.";
                    return null;
                }
            }
            // This also catches files whose lines all failed or had no parsable date.
            if (t.Rows.Count == 0)
            {
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            else
            {
                // Only the default view is sorted; the queries below walk t.Rows in file order.
                t.DefaultView.Sort = "Date, FITID ASC";
                foreach (string account in t.Rows.Cast<DataRow>().Select(x => Conversions.ToString(x["Account"])).Distinct())
                {
                    DataRow dr = accounts.NewRow();
                    // Each currency seen for the account is totalled as a double. For example,
                    // rows of -12.50 and 3.00 give -9.50. The accounts table must take five values
                    // in the order account, account, type, currency, total.
                    foreach (string currencyCode in t.Rows.Cast<DataRow>().Where(x => Conversions.ToString(x["Account"]) == account).Select(x => Conversions.ToString(x["Currency"])).Distinct())
                    {
                        double totalInCurrency = t.Rows.Cast<DataRow>().Select(x => x).Where(x => Conversions.ToString(x["Account"]) == account && Conversions.ToString(x["Currency"]) == currencyCode).Select(x => Conversions.ToDouble(x["Amount"])).Sum();
                        // .ItemArray must be set in one go. Seems like it's actually creating a new array and elements added to dr["ItemArray"] don't persist in the datatable.
                        dr.ItemArray = new object[] { account, account, type, currencyCode, totalInCurrency };
                    }
                    accounts.Rows.Add(dr);
                }
                // "Ready ..." is shown even when some lines were dropped as errors.
                progress.Text = "Ready ...";

                if (errors.Count > 0)
                {
                    StringBuilder msg = new StringBuilder();
                    // Each line of the message reads as the exception text followed by its count
                    // in brackets.
                    Array.ForEach(errors.Keys.ToArray(), x => msg.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                    MessageBox.Show(msg.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    msg.Length = 0;
                }

                // The dates list keeps first-seen order, so the earliest and latest dates are
                // taken from it. The list is not sorted. It can't be empty
                // here, because every added row added its date.
                var results = new Dictionary<string, object>() {
                    { "startDate", dates.Min() },
                    { "endDate", dates.Max() },
                    { "acType", "CC" },
                    { "multiCurrency", false }
                };
                // acType is always "CC" and multiCurrency always false, whatever currencies the
                // file held.
                return results;
            }
        }
    }
    /// <summary>
    /// Both members take a loosely typed args dictionary, and each implementation decides which
    /// keys it reads.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
