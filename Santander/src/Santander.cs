/*
 * Imports a bank CSV export into DataTables that the caller supplies for transactions, accounts
 * and payees. LoadFile first picks comma or tab through DetectDelimiter, then reads rows with
 * TextFieldParser. A row whose first field parses as a date becomes a transaction. The row after a
 * "Sort code" row sets the account number and currency for the rows that follow. Failures are
 * tallied by message and shown together, selected payees are added to the payee table, and the
 * date span of the rows is returned. GetButton supplies the toolbar entry, and together the two
 * methods implement IBasicInterface.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
namespace Santander
{
    /// <summary>
    /// Has no fields, so each LoadFile call works only on the tables and values passed in args.
    /// </summary>
    public class Santander : IBasicInterface
    {
        public Santander()
        {
        }

        /// <summary>
        /// Builds a fixed-size, text-only button whose Tag carries args["version"] as a string;
        /// args must contain that key or the indexer throws KeyNotFoundException.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Santander Corporate (UK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Reads the keys table, filePath, currency, accounts, progress and payeeTable. It clears
        /// the transaction and account tables before reading. It returns null when the file is not
        /// CSV or yields no transactions, otherwise a dictionary with the date range and fixed
        /// account-type values.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable transactionTable = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accountTable = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            // Counts the rows seen on each date so every transaction gets a per-day sequence
            // number in its FITID; a row that fails later still keeps the number it took.
            Dictionary<DateTime, int> fitidCounts = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            transactionTable.Rows.Clear();
            accountTable.Rows.Clear();
            string[] fields = null;
            DataRow transactionRow = null;
            DateTime date = DateTime.MinValue;
            // Maps each exception message to the number of times it occurred, so repeated failures
            // appear as one line with a count.
            Dictionary<string, int> errors = new Dictionary<string, int>();
            // Used until a "Sort code" header row overrides it; transactions read before that
            // header carry this value.
            string accountNumber = "1234567890";
            string fileCurrency = "GBP";
            List<string> newPayees = new List<string>();
            // Sentinel meaning no balance has been read yet; the assignment after each added row
            // compares against it.
            decimal openingBalance = -9999999999M;
            // Only the extension is checked, case-insensitively; the file content is not inspected
            // before parsing.
            if (!filePath.ToLower().EndsWith("csv"))
            {
                MessageBox.Show("Santander Corporate script only supports CSV files.", "Unsupported file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return null;
            }
            // The file is read once here to choose the delimiter and then again in full by the
            // parser below.
            string delimiter = DetectDelimiter(filePath);
            TextFieldParser textFieldParser = new TextFieldParser(filePath, Encoding.GetEncoding(1252));
            // Quoted fields are honoured, so a comma inside a quoted narrative does not split the
            // row.
            textFieldParser.HasFieldsEnclosedInQuotes = true;
            textFieldParser.Delimiters = new string[] { delimiter };
            try
            {
                decimal amount = default(decimal);
                string trnType = null;
                string[] columnNames = new string[] { "Date", "Narrative", "Transaction Type", "Debit", "Credit", "Current Balance" };
                while (!textFieldParser.EndOfData)
                {
                    fields = textFieldParser.ReadFields();
                    // Rows whose first field is not a d/M/yyyy date, such as headers or blank
                    // lines, fall through to the Sort code check and are otherwise ignored.
                    if (DateTime.TryParseExact(fields[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date) || DateTime.TryParseExact(fields[0].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date))
                    {
                        try
                        {
                            // checked makes the per-day counter throw on overflow instead of
                            // wrapping, and the outer catch records that failure.
                            checked
                            {
                                if (fitidCounts.ContainsKey(date))
                                {
                                    fitidCounts[date] = fitidCounts[date] + 1;
                                }
                                else
                                {
                                    fitidCounts.Add(date, 1);
                                }
                                // A non-empty Credit column (index 4) marks a credit; the
                                // code-specific checks further down may replace this default type.
                                trnType = ((!string.IsNullOrEmpty(fields[4].Trim())) ? "CREDIT" : "DEBIT");
                                transactionRow = transactionTable.NewRow();
                                transactionRow["Memo"] = ((!string.IsNullOrEmpty(fields[1].Trim())) ? fields[1].Trim() : null);
                                try
                                {
                                    // The hyphen count picks the pattern. With two hyphens, " -
                                    // (.*?) - " captures the middle part, so "962 - BANK TRANSFER
                                    // - DEBIT" gives "BANK TRANSFER".
                                    char[] hyphens = fields[2].ToCharArray().Where(x => x == '-').Select(x => x).ToArray();
                                    Match match = Regex.Match(fields[2], ((hyphens.Count() == 2) ? " - (.*?) - " : "- (.*?)"), RegexOptions.IgnoreCase);
                                    // With one hyphen, the lazy "- (.*?)" captures nothing, so the
                                    // whole type is taken and cut after its last hyphen below:
                                    // "966 - DIRECT DEBIT" becomes "DIRECT DEBIT".
                                    transactionRow["Payee"] = (string.IsNullOrEmpty(match.Groups[1].Value) ? fields[2].Trim() : match.Groups[1].Value);
                                    if (Conversions.ToString(transactionRow["Payee"]).Contains("-"))
                                    {
                                        transactionRow["Payee"] = Conversions.ToString(transactionRow["Payee"]).Split('-').Last().Trim();
                                    }
                                    // Outgoing transfers with a REFERENCE marker are split around
                                    // it. Text after the marker becomes the reference and text
                                    // before it becomes the memo. The payee is whatever follows
                                    // PAYMENT TO or TRANSFER TO in that memo.
                                    if (fields[2].Equals("962 - BANK TRANSFER - DEBIT") && fields[1].Contains("REFERENCE") && (fields[1].Contains("PAYMENT TO") || fields[1].Contains("TRANSFER TO ")))
                                    {
                                        transactionRow["Reference"] = Regex.Split(fields[1], "(REFERENCE)").Last().Trim();
                                        transactionRow["Memo"] = Regex.Split(fields[1], "(REFERENCE)").First().Trim();
                                        transactionRow["Payee"] = Regex.Split(Conversions.ToString(transactionRow["Memo"]), fields[1].Contains("PAYMENT TO") ? "(PAYMENT TO)" : "(TRANSFER TO)").Last().Trim();
                                        if (!(Information.IsDBNull(RuntimeHelpers.GetObjectValue(transactionRow["Payee"])) || newPayees.Contains(Conversions.ToString(transactionRow["Payee"]))))
                                        {
                                            newPayees.Add(Conversions.ToString(transactionRow["Payee"]));
                                        }
                                    }
                                    else if (new string[] { "966 - DIRECT DEBIT", "595 - ATM DEBIT", "878 - STANDING ORDER - DEBIT" }.Contains(fields[2].Trim()) && fields[1].Contains("PAYMENT TO"))
                                    {
                                        // Takes the payee as the text between PAYMENT TO and REF;
                                        // if that is blank, the text up to the next comma is used
                                        // instead.
                                        match = Regex.Match(fields[1], "PAYMENT TO(.*?)REF");
                                        if (string.IsNullOrEmpty(match.Groups[1].Value.Trim()))
                                        {
                                            match = Regex.Match(fields[1], "PAYMENT TO(.*?)\\,");
                                        }
                                        // When the captured text contains a star, the part after
                                        // the last star is the payee and the part before the first
                                        // star becomes the reference. For example, " ABC*SHOP "
                                        // gives the payee "SHOP".
                                        transactionRow["Payee"] = (match.Groups[1].Value.Contains("*") ? match.Groups[1].Value.Split('*').Last() : match.Groups[1].Value).Trim();
                                        if (match.Groups[1].Value.Contains("*"))
                                        {
                                            transactionRow["Reference"] = match.Groups[1].Value.Split('*').First();
                                        }
                                        // Payees from the ATM code are set on the row but not
                                        // collected for the payee table.
                                        if (!(fields[2].Equals("595 - ATM DEBIT") || Information.IsDBNull(RuntimeHelpers.GetObjectValue(transactionRow["Payee"])) || newPayees.Contains(Conversions.ToString(transactionRow["Payee"]))))
                                        {
                                            newPayees.Add(Conversions.ToString(transactionRow["Payee"]));
                                        }
                                        // A "REF...," match overrides any reference taken from a
                                        // star; removing "ERENCE" turns "REFERENCE ABC123," into
                                        // "ABC123".
                                        match = Regex.Match(fields[1], "REF(.*?)\\,");
                                        if (!string.IsNullOrEmpty(match.Groups[1].Value.Trim()))
                                        {
                                            transactionRow["Reference"] = match.Groups[1].Value.Replace("ERENCE", string.Empty).Trim();
                                        }
                                    }
                                    else
                                    {
                                        // Other rows take the text between "REF." and "FROM" as
                                        // the reference, which becomes an empty string rather than
                                        // DBNull when there is no match.
                                        match = Regex.Match(fields[1], "REF\\.(.*?)FROM");
                                        transactionRow["Reference"] = match.Groups[1].Value;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failure in payee or reference extraction is discarded, and
                                    // the row is still added with whatever fields were already
                                    // set.
                                    ProjectData.SetProjectError(ex);
                                    ProjectData.ClearProjectError();
                                }
                                // Each transaction code maps to its own type, and a row whose code
                                // matches none of these checks keeps CREDIT or DEBIT.
                                if (new string[] { "962 - BANK TRANSFER - DEBIT", "923 - BANK TRANSFER - CREDIT" }.Contains(fields[2].Trim()))
                                {
                                    trnType = "XFER";
                                }
                                if (fields[2].Equals("966 - DIRECT DEBIT"))
                                {
                                    trnType = "DIRECTDEBIT";
                                }
                                if (fields[2].Equals("878 - STANDING ORDER - DEBIT"))
                                {
                                    trnType = "REPEATPMT";
                                }
                                if (fields[2].Trim().Equals("964 - CHARGES - DEBIT"))
                                {
                                    trnType = "FEE";
                                }
                                if (fields[2].Trim().Equals("924 - CHARGES - CREDIT") && fields[1].Trim().StartsWith("INTEREST PAID"))
                                {
                                    trnType = "INT";
                                }
                                // The 595 code is split by how the narrative starts; a 595 row
                                // that starts with neither text stays DEBIT or CREDIT.
                                if (fields[2].Equals("595 - ATM DEBIT") && fields[1].StartsWith("CARD PAYMENT"))
                                {
                                    trnType = "POS";
                                }
                                if (fields[2].Equals("595 - ATM DEBIT") && fields[1].StartsWith("CASH WITHDRAWAL"))
                                {
                                    trnType = "ATM";
                                }
                                // The amount comes from Credit if that column is filled, otherwise
                                // from Debit. The file currency text is stripped and the value is
                                // parsed with en-GB rules, where NumberStyles.Any also accepts
                                // currency symbols and thousands separators.
                                amount = decimal.Parse((string.IsNullOrEmpty(fields[4].Trim()) ? fields[3].Trim() : fields[4].Trim()).Replace(fileCurrency, string.Empty), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
                                transactionRow["Date"] = date;
                                // For example, the third row on a given date gets "FITID", then
                                // that date as yyyyMMdd, then "003".
                                transactionRow["FITID"] = "FITID" + Strings.Format(date, "yyyyMMdd") + fitidCounts[date].ToString("D3");
                                transactionRow["TRNTYPE"] = trnType;
                                // Debit amounts are negated, so a Debit of 12.50 with an empty
                                // Credit is stored as -12.50.
                                transactionRow["Amount"] = decimal.Multiply(amount, string.IsNullOrEmpty(fields[4].Trim()) ? (-1) : 1);
                                transactionRow["Currency"] = fileCurrency;
                                transactionRow["Account"] = accountNumber;
                                // "cb" is set only on provisional rows; other rows leave it unset.
                                if (fields[2].Contains("PROVISIONAL"))
                                {
                                    transactionRow["cb"] = true;
                                }
                                // The last memo character is dropped only when the payee is
                                // exactly TRANSCASH and the memo starts with "TC".
                                if (!(Information.IsDBNull(RuntimeHelpers.GetObjectValue(transactionRow["Payee"])) || !(Operators.CompareString(transactionRow["Payee"].ToString().Trim(), "TRANSCASH", TextCompare: false) == 0) || Information.IsDBNull(RuntimeHelpers.GetObjectValue(transactionRow["Memo"])) || !transactionRow["Memo"].ToString().StartsWith("TC")))
                                {
                                    try
                                    {
                                        transactionRow["Memo"] = transactionRow["Memo"].ToString().Remove(transactionRow["Memo"].ToString().Length - 1, 1);
                                    }
                                    catch (Exception ex)
                                    {
                                        ProjectData.SetProjectError(ex);
                                        ProjectData.ClearProjectError();
                                    }
                                }
                                transactionTable.Rows.Add(transactionRow);
                                // The opening balance comes from the Current Balance column of the
                                // first row that reaches this line with a non-empty value. After
                                // that the sentinel no longer matches, so later rows cannot
                                // replace it.
                                openingBalance = ((decimal.Compare(openingBalance, -9999999999M) == 0 && !string.IsNullOrEmpty(fields[5].Trim())) ? decimal.Parse(fields[5].Replace(fileCurrency, string.Empty).Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB")) : openingBalance);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A row that throws above, for example with fewer than six fields or
                            // an amount that cannot be parsed, is tallied here. If the throw came
                            // from the balance parse, the row is already in the table and stays
                            // there.
                            ProjectData.SetProjectError(ex);
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message] = checked(errors[ex.Message] + 1);
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }
                            ProjectData.ClearProjectError();
                        }
                    }
                    else if (!string.IsNullOrEmpty(fields[0].Trim()) && fields[0].Trim().Contains("Sort code"))
                    {
                        // The row after a Sort code row is consumed here: its field 1 becomes the
                        // account number and field 4 the currency for all later transactions.
                        fields = textFieldParser.ReadFields();
                        fileCurrency = fields[4].Trim();
                        accountNumber = fields[1].Trim();
                    }
                }
            }
            finally
            {
                if (textFieldParser != null)
                {
                    // Runs even when reading throws, so the file handle is released.
                    textFieldParser.Dispose();
                }
            }
            if (transactionTable.Rows.Count == 0)
            {
                // An empty result ends the load with only a status message and no error dialog.
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            try
            {
                DataRow accountRow = accountTable.NewRow();
                // Writes one account row with the account number in the first two columns, the
                // currency argument rather than the file currency, and the opening balance as
                // text. If no balance was ever read, the sentinel value is stored.
                accountRow.ItemArray = new object[]
                {
                    accountNumber,
                    accountNumber,
                    "Current / Checking",
                    currency,
                    Conversions.ToString(openingBalance),
                    1
                };
                accountTable.Rows.Add(accountRow);
            }
            catch (Exception ex)
            {
                // Account-row failures join the same tally as row failures and are reported in the
                // same dialog.
                ProjectData.SetProjectError(ex);
                if (errors.ContainsKey(ex.Message))
                {
                    errors[ex.Message] = checked(errors[ex.Message] + 1);
                }
                else
                {
                    errors.Add(ex.Message, 1);
                }
                ProjectData.ClearProjectError();
            }
            if (newPayees.Count > 0)
            {
                // Matches at most 32 characters, so each stored name is the first 32 characters
                // after whitespace runs collapse to single spaces.
                Regex regex = new Regex(".{0,32}");
                foreach (string payee in newPayees)
                {
                    try
                    {
                        // The duplicate check compares the payee as it is stored, normalized and
                        // cut to 32 characters.
                        if (!string.IsNullOrEmpty(payee) && !(from x in payeeTable.Rows.Cast<object>()
                                                            select Conversions.ToString(((DataRow)x)["NAME"])).ToList().Contains(regex.Match(Regex.Replace(payee.Trim(), "\\s+", " ")).Value.Trim()))
                        {
                            DataRow payeeRow = payeeTable.NewRow();
                            // Stores the same normalised, truncated form that the duplicate check
                            // compared, so a second payee that differs only past character 32 is
                            // skipped.
                            payeeRow["NAME"] = regex.Match(Regex.Replace(payee.Trim(), "\\s+", " ")).Value.Trim();
                            payeeTable.Rows.Add(payeeRow);
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        if (errors.ContainsKey(ex.Message))
                        {
                            errors[ex.Message] = checked(errors[ex.Message] + 1);
                        }
                        else
                        {
                            errors.Add(ex.Message, 1);
                        }
                        ProjectData.ClearProjectError();
                    }
                }
            }
            // Sorting changes only the default view; the row order in the table itself is
            // unchanged.
            transactionTable.DefaultView.Sort = "Date, FITID ASC";
            toolStripStatusLabel.Text = "Ready ...";
            if (errors.Count > 0)
            {
                StringBuilder errorText = new StringBuilder();
                // Lists each distinct message once, with its count in parentheses, in a single
                // dialog.
                Array.ForEach(errors.Keys.ToArray(), delegate(string x)
                {
                    errorText.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n");
                });
                MessageBox.Show(errorText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                errorText.Length = 0;
            }
            // Sorts the values of column index 1 from every row; the table is non-empty here, so
            // First and Last give the earliest and latest.
            List<DateTime> dates = (from x in transactionTable.Rows.Cast<object>()
                                    select Conversions.ToDate(((DataRow)x)[1])
            into q
                                    orderby q
                                    select q).ToList();
            // accountNumber is returned as null, and the account itself is placed in the account
            // table instead.
            return new Dictionary<string, object>
            {
                { "startDate", dates.First() },
                { "endDate", dates.Last() },
                { "acType", "CR" },
                { "multiCurrency", false },
                { "accountNumber", null }
            };
        }
        /// <summary>
        /// Chooses between comma and tab by totalling, over every line of the file, how many pieces
        /// each character splits the line into.
        /// </summary>
        private static string DetectDelimiter(string filepath)
        {
            Dictionary<string, int> fieldCounts = new Dictionary<string, int>
            {
                { "cm", 0 },
                { "tb", 0 }
            };
            using (StreamReader streamReader = new StreamReader(filepath))
            {
                checked
                {
                    while (!streamReader.EndOfStream)
                    {
                        try
                        {
                            string line = streamReader.ReadLine();
                            // Every line adds at least 1 to both totals; "a,b,c" adds 3 to cm and
                            // 1 to tb.
                            fieldCounts["cm"] += line.Split(',').Count();
                            fieldCounts["tb"] += line.Split('\t').Count();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            // A failing line is skipped and counting continues with the next one.
                            ProjectData.ClearProjectError();
                        }
                    }
                }
            }
            // Tab wins only with a strictly higher total, so a tie, such as a file with neither
            // character, yields a comma.
            if (fieldCounts["tb"] <= fieldCounts["cm"])
            {
                return ",";
            }
            return "\t";
        }
    }
    /// <summary>
    /// Defines the pair of calls the loader exposes: LoadFile fills the passed tables from a file,
    /// and GetButton supplies the toolbar entry.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
