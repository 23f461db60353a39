/*
 * Imports transactions from one of two CSV layouts into a DataTable the caller supplies, then
 * builds one account row per distinct account. LoadFile reads the first line as a header. If that
 * header holds all ten order-history column names, each dated line becomes one row. Otherwise
 * lines are read by fixed column positions as settlement data, and consecutive lines that share a
 * key are summed into one row. Both paths give each row a FITID made from its date plus a per-date
 * counter, and collect failures by message. They then share the error report, the account totals
 * and the returned date range.
 */
using System;  
using System.Collections.Generic;  
using System.Data;  
using System.Linq;  
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace AmazonCSV
{
    /// <summary>
    /// Implements IBasicInterface and keeps no fields, so each LoadFile call works only on the
    /// objects passed in args.
    /// </summary>
    public class AmazonCSV : IBasicInterface
    {

        public AmazonCSV()
        {

        }

        /// <summary>
        /// Expects args to hold "table", "filePath", "currency", "accounts", "defAccount",
        /// "progress" and "balances". A missing key throws before the file is opened, and a value
        /// of the wrong type throws on the cast. Returns a settings dictionary when at least one
        /// row was added.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable co = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accs = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // Counts rows per exact DateTime so rows on the same date get FITID suffixes 001, 002,
            // 003 and so on; both layouts share it.
            Dictionary<DateTime, int> keyCount;
            keyCount = new Dictionary<DateTime, int>();

            string[] data = null;
            DateTime dateVal;
            // Maps each failure message to how often it occurred, so many bad lines that throw the
            // same exception make one line of the report.
            Dictionary<string, int> errorMessages;
            errorMessages = new Dictionary<string, int>();
            // Both tables are emptied first, so a load replaces their contents rather than
            // appending, even if the file later fails.
            co.Rows.Clear();
            accs.Rows.Clear();
            TextFieldParser tp;
            using (tp = new TextFieldParser(filePath))
            {
                tp.HasFieldsEnclosedInQuotes = true;
                // Either comma or tab separates fields, so one reader handles both comma- and
                // tab-separated exports.
                tp.Delimiters = new string[] { ",", "\t" };
                try
                {
                    DataRow newRow = null;
                    Dictionary<string, double> sRow;
                    sRow = new Dictionary<string, double>();
                    string postedDate = null;
                    string[] groupRow = null;
                    string havingCurrency = null;
                    bool acSet = default;
                    bool principal = default;
                    DateTime startDate1 = DateTime.MinValue;
                    DateTime endDate1 = DateTime.MinValue;
                    // The first line is consumed here as the header: the order-history branch
                    // takes column positions from it, while the settlement branch uses fixed
                    // indexes and never looks at it again.
                    var tmpData = tp.ReadFields();
                    // Intersect yields distinct names, so the count is 10 only when every one of
                    // the ten names appears exactly as spelled, case included; any other header
                    // falls through to the settlement layout.
                    if (tmpData.Intersect(new[] { "order id", "items", "to", "date", "total", "postage", "gift", "VAT", "refund", "payments" }).Count() == 10)
                    {
                        while (!tp.EndOfData)
                        {
                            try
                            {
                                data = tp.ReadFields();
                                // Dates must be year-month-day, such as 2021-3-7 or 2021-03-07.
                                // Lines whose date does not parse are skipped without being
                                // counted as errors.
                                if (DateTime.TryParseExact(data[Array.IndexOf(tmpData, "date")].Trim(), "yyyy-M-d", CultureInfo.CurrentUICulture, DateTimeStyles.None, out dateVal))
                                {
                                    newRow = co.NewRow();
                                    if (keyCount.ContainsKey(dateVal))
                                        keyCount[dateVal] += 1;
                                    else
                                        keyCount.Add(dateVal, 1);
                                    newRow["Date"] = dateVal;
                                    newRow["Memo"] = data[Array.IndexOf(tmpData, "items")].Trim();
                                    // For example, the second row dated 7 March 2021 gets "FITID",
                                    // then the formatted date, then "002".
                                    newRow["FITID"] = "FITID" + Strings.Format(dateVal, "yyyyMMddhhmmss") + keyCount[dateVal].ToString("D3");
                                    // decimal.Parse uses the current culture and throws on text
                                    // such as an empty total. The exception is caught below and
                                    // the line is dropped.
                                    newRow["Amount"] = decimal.Parse(data[Array.IndexOf(tmpData, "total")].Trim());
                                    newRow["TRNTYPE"] = (Conversions.ToDouble(newRow["Amount"]) > 0d) ? "CREDIT" : "DEBIT";
                                    newRow["Currency"] = currency;
                                    newRow["Reference"] = data[Array.IndexOf(tmpData, "order id")].Trim();
                                    // cb is true only for zero-amount rows.
                                    newRow["cb"] = Conversions.ToDecimal(newRow["Amount"]) == 0M;
                                    co.Rows.Add(newRow);
                                }
                            }
                            catch (Exception ex)
                            {
                                if (errorMessages.ContainsKey(ex.Message))
                                    errorMessages[ex.Message] += 1;
                                else
                                    errorMessages.Add(ex.Message, 1);
                            }
                        }

                        if (co.Rows.Count > 0)
                        {
                            // Dates are compared as OLE Automation doubles to find the earliest
                            // and latest rows. With no rows, both stay DateTime.MinValue.
                            startDate1 = DateTime.FromOADate(co.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)["Date"]).ToOADate()).Min());
                            endDate1 = DateTime.FromOADate(co.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)["Date"]).ToOADate()).Max());
                        }
                    }
                    else
                    {
                        bool closeLast = false;
                        // && binds tighter than ||, so once the file is exhausted the loop runs
                        // one extra pass, and only if a line was read and that pass has not
                        // happened yet.
                        while (!tp.EndOfData || !closeLast && data != null)
                        {
                            try
                            {
                                // The last record is read once more with a changed key in column 6,
                                // so that the last group is closed and written like the others (a
                                // one-row last group takes its own posted date).
                                if (tp.EndOfData) { closeLast = true; data[6] += " "; postedDate = string.IsNullOrEmpty(postedDate) ? data[17] : postedDate; }
                                else data = tp.ReadFields();
                                // The first line whose column 0 is non-empty and is not the text
                                // settlement-id fixes defAccount and the Account column default
                                // for the rest of the file.
                                if (Operators.CompareString(Conversions.ToString(data[0]), "settlement-id", false) != 0 && !string.IsNullOrEmpty(Conversions.ToString(data[0])))
                                {
                                    if (!acSet)
                                    {
                                        defAccount = Conversions.ToString(data[0]);
                                        co.Columns["Account"].DefaultValue = defAccount;
                                        acSet = true;
                                    }
                                }

                                // A summary line is recognised by a value in column 1 and an empty
                                // column 6. Only the first such line sets the date range and the
                                // default currency, and a timestamp that does not parse throws
                                // into the outer catch.
                                if (!string.IsNullOrEmpty(data[1]) && DateTime.Compare(startDate1, DateTime.MinValue) == 0)
                                {
                                    if (string.IsNullOrEmpty(data[6]))
                                    {
                                        startDate1 = DateTime.ParseExact(data[1], "yyyy-M-dTHH:mm:sszzz", CultureInfo.InvariantCulture);
                                        endDate1 = DateTime.ParseExact(data[2], "yyyy-M-dTHH:mm:sszzz", CultureInfo.InvariantCulture);
                                        co.Columns["Currency"].DefaultValue = data[5].Trim();
                                    }
                                }

                                // havingCurrency keeps the last non-empty column 5, so a written
                                // group takes the currency seen up to the line that closed it.
                                if (!string.IsNullOrEmpty(Conversions.ToString(data[5])))
                                    havingCurrency = Conversions.ToString(data[5]);

                                // Only lines with values in column 0 and column 17 take part in
                                // grouping. sRow holds at most one key: the current group's column
                                // 6 and column 7 joined by a space, with the running total of
                                // column 24.
                                if (!string.IsNullOrEmpty(Conversions.ToString(data[0])) && !string.IsNullOrEmpty(Conversions.ToString(data[17])))
                                {
                                    try
                                    {
                                        if (sRow.Keys.Count == 0)
                                        {
                                            // A line whose column 10 is the literal text
                                            // shipment-id never opens a group.
                                            if (Operators.CompareString(Conversions.ToString(data[10]), "shipment-id", false) != 0)
                                            {
                                                if (string.IsNullOrEmpty(postedDate))
                                                {
                                                    if (!string.IsNullOrEmpty(Conversions.ToString(data[17])))
                                                        postedDate = Conversions.ToString(data[17]);
                                                }
                                                // A line with both columns 9 and 10 empty does not
                                                // open a group, though it may already have set
                                                // postedDate.
                                                if (string.IsNullOrEmpty(Conversions.ToString(data[10])) && string.IsNullOrEmpty(Conversions.ToString(data[9])))
                                                {
                                                }
                                                else
                                                {
                                                    sRow.Add(Conversions.ToString(data[6]) + " " + Conversions.ToString(data[7]), string.IsNullOrEmpty(Conversions.ToString(data[24])) ? 0.0 : Conversions.ToDouble(Conversions.ToString(data[24])));
                                                    groupRow = data;
                                                    principal = Operators.CompareString((string)data[23], "Principal", false) == 0;
                                                }
                                            }
                                        }
                                        else if (sRow.ContainsKey(Conversions.ToString(data[6]) + " " + Conversions.ToString(data[7])))
                                        {
                                            if (string.IsNullOrEmpty(postedDate))
                                            {
                                                postedDate = Conversions.ToString(data[17]);
                                            }
                                            // An empty amount adds nothing, while non-numeric text
                                            // throws and the line is counted as an error.
                                            if (!string.IsNullOrEmpty(Conversions.ToString(data[24])))
                                                sRow[sRow.Keys.ElementAtOrDefault(0)] += Conversions.ToDouble(Conversions.ToString(data[24]));
                                            // principal is sticky within a group: once any member
                                            // line says Principal, it stays true until the group
                                            // is closed.
                                            if (Operators.CompareString((string)data[23], "Principal", false) == 0)
                                            {
                                                principal = true;
                                            }
                                        }
                                        else
                                        {
                                            // A line with a different key closes the current
                                            // group, which is dated by the first posted date
                                            // recorded for it. If that date does not parse, the
                                            // group stays open.
                                            if (DateTime.TryParseExact(postedDate, "yyyy-M-dTHH:mm:sszzz", CultureInfo.InvariantCulture, DateTimeStyles.None, out dateVal))
                                            {
                                                // Groups that sum to exactly 0.0 are not written
                                                // out; the row that closes any group starts the next.
                                                if (sRow[sRow.Keys.ElementAtOrDefault(0)] != 0.0)
                                                {
                                                    newRow = co.NewRow();
                                                    if (keyCount.ContainsKey(dateVal))
                                                        keyCount[dateVal] += 1;
                                                    else
                                                        keyCount.Add(dateVal, 1);
                                                    // The first column gets the inverse of principal, so
                                                    // a group with no Principal line is marked true.
                                                    newRow[0] = !principal;
                                                    newRow["Date"] = dateVal;
                                                    // Example: groupRow[6] of "A" and key "A 123" give
                                                    // Memo "A CHQ 123" and Payee "123", the last
                                                    // space-separated token of the key.
                                                    newRow["Memo"] = ((!string.IsNullOrEmpty(groupRow[6])) ? groupRow[6].Trim() + " " : null) + "CHQ " + sRow.Keys.ElementAtOrDefault(0).ToString().Split(' ').Last();
                                                    newRow["Payee"] = sRow.Keys.ElementAtOrDefault(0).ToString().Split(' ').Last();
                                                    newRow["FITID"] = "FITID" + Strings.Format(dateVal, "yyyyMMddhhmmss") + keyCount[dateVal].ToString("D3");
                                                    // The sum is stored in its string form and read back
                                                    // by TRNTYPE below: a positive total becomes CREDIT
                                                    // and a negative one DEBIT.
                                                    newRow["Amount"] = sRow[sRow.Keys.ElementAtOrDefault(0)].ToString();
                                                    newRow["TRNTYPE"] = (Conversions.ToDouble(newRow["Amount"]) > 0d) ? "CREDIT" : "DEBIT";
                                                    newRow["Currency"] = havingCurrency;
                                                    // Column 16 of the group's first line, trimmed, is
                                                    // appended to defAccount, so each distinct suffix
                                                    // becomes a separate account row below.
                                                    newRow["Account"] = defAccount + (string.IsNullOrEmpty(groupRow[16]) ? null : groupRow[16].Trim());
                                                    co.Rows.Add(newRow);
                                                }
                                                principal = Operators.CompareString((string)data[23], "Principal", false) == 0;
                                                // The row that triggered the close starts the next
                                                // group with its own key, amount and posted date.
                                                postedDate = Conversions.ToString(data[17]);
                                                sRow.Clear();
                                                // Unlike when the first group opens, a non-numeric
                                                // amount here starts the group at 0.0 instead of
                                                // throwing.
                                                sRow.Add(Conversions.ToString(data[6]) + " " + Conversions.ToString(data[7]), Versioned.IsNumeric((object)data[24]) ? Conversions.ToDouble(Conversions.ToString(data[24])) : 0.0);
                                                groupRow = data;
                                            }
                                            else
                                            {
                                                // The posted-date text that failed to parse is
                                                // itself the error key.
                                                if (errorMessages.ContainsKey(postedDate))
                                                    errorMessages[postedDate] += 1;
                                                else
                                                    errorMessages.Add(postedDate, 1);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        if (errorMessages.ContainsKey(ex.Message))
                                            errorMessages[ex.Message] += 1;
                                        else
                                            errorMessages.Add(ex.Message, 1);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any failure in a line, including an index error on a short line,
                                // is counted and the loop moves on to the next line.
                                if (errorMessages.ContainsKey(ex.Message))
                                    errorMessages[ex.Message] += 1;
                                else
                                    errorMessages.Add(ex.Message, 1);
                            }
                        }
                    }

                    // Rows that could not be read are reported, whether or not others were added.
                    if (errorMessages.Count > 0)
                    {
                        StringBuilder sb;
                        sb = new StringBuilder();
                        // Each distinct message is listed once, with its count in brackets, one
                        // per line.
                        Array.ForEach(errorMessages.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(errorMessages[x]) + ")\r\n"));
                        MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        sb.Length = 0;
                    }

                    if (co.Rows.Count > 0)
                    {
                        // Collects the distinct non-null Account values. Order-history rows get
                        // Account only from the column's existing default, since that branch never
                        // sets it.
                        var userRows = co.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Account"])).Select(x => Conversions.ToString(((DataRow)x)["Account"])).Distinct().ToArray();
                        DataRow accRow = null;
                        foreach (string c in userRows)
                        {
                            accRow = accs.NewRow();
                            // ItemArray assigns by column position: the account name twice, a
                            // fixed type, the passed currency, and the sum of Amount over that
                            // account's rows.
                            accRow.ItemArray = new object[] { c, c, "Current / Checking", currency, co.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(c)).Select(x => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum() };
                            accs.Rows.Add(accRow);
                        }

                        // Only the default view is sorted; the rows keep file order in the table
                        // itself.
                        co.DefaultView.Sort = "Date,FITID ASC";

                        progress.Text = "Ready ...";
                        // acType, multiCurrency and accountNumber are fixed values; only the date
                        // range depends on the file.
                        return new Dictionary<string, object>()
                    {
                        { "startDate", startDate1 },
                        { "endDate",   endDate1},
                        { "acType", "CR"},
                        {"multiCurrency",false },
                        { "accountNumber", null}
                    };
                    }
                }
                finally
                {
                    if (tp != null)
                        tp.Dispose();
                }
            }

            // Reached when no row was added, for example from a header-only file.
            return null;
        }

        /// <summary>
        /// Builds a text-only button 140 by 35 pixels with auto-size off. Tag carries
        /// args["version"] as a string, and a missing version key throws.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "Amazon Settlement CSV",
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
