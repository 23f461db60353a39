/*
 * Reads a comma-separated bank export into the caller's transaction table and rebuilds the
 * caller's accounts table from it. LoadFile takes every input through the args dictionary. It
 * tries a named-column layout first and otherwise a fixed-position layout, and gives each parsed
 * row a date-based FITID, a CREDIT or DEBIT type, a memo and a payee; the positional layout also
 * adds new payees to the payee table. Row failures are collected by message and shown once at the
 * end. A summary dictionary of date range and currency is returned, or null when no row parsed.
 * GetButton builds the toolbar button for this importer.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;

namespace USAAUS;

public class USAAUS : IBasicInterface
{
    /// <summary>
    /// Every key read below must be present in args, or the dictionary indexer throws before any
    /// parsing starts; the casts also throw if a value has another type. Results go into the passed
    /// tables rather than the return value.
    /// </summary>
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
        DataTable table = (DataTable)args["table"];
        string filePath = Conversions.ToString(args["filePath"]);
        string currency = Conversions.ToString(args["currency"]);
        string dateFormat = Conversions.ToString(args["dateFormat"]);
        DataTable accounts = (DataTable)args["accounts"];
        Conversions.ToString(args["defAccount"]);
        ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
        Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
        DataTable payeeTable = (DataTable)args["payeeTable"];
        // Counts rows per calendar day so each row on one day gets its own FITID suffix; shared by
        // both layouts.
        Dictionary<string, int> fitidCounts = new Dictionary<string, int>();
        string dateKey = null;
        string[] fields = null;
        // Integer arithmetic in this block, such as the per-day counters, throws on overflow
        // instead of wrapping.
        checked
        {
            Dictionary<string, int> columns = new Dictionary<string, int>
            {
                { "Date", 2 },
                { "Memo", 4 },
                { "Payee", 5 },
                { "Amount", 6 }
            };
            new Dictionary<DateTime, int>();
            IEnumerable<int> values = columns.Values;
            Enumerable.Max(Enumerable.Select(values, (int x) => x));
            DataRow row = null;
            DateTime dateTime = DateTime.MinValue;
            string description = null;
            DataRow payeeRow = null;
            // Keyed by exception message, so repeated failures of one kind take a single entry
            // with a count.
            Dictionary<string, int> errors = new Dictionary<string, int>();
            // Both tables are emptied so a load replaces earlier results; the payee table is not
            // cleared, so payees build up across loads.
            table.Rows.Clear();
            accounts.Rows.Clear();
            // The file is decoded with the Windows-1252 code page, and quoted fields may contain
            // commas.
            using (TextFieldParser parser = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[1] { "," };
                fields = parser.ReadFields();
                // The first layout is chosen only when all six header names are present, in any
                // order. Any other first record falls through to the positional layout and is read
                // as a row, since such files may have no header.
                if (Enumerable.Intersect((IEnumerable<string>)fields, (IEnumerable<string>)new string[6] { "Date", "Description", "Original Description", "Category", "Amount", "Status" }).Count() == 6)
                {
                    while (!parser.EndOfData)
                    {
                        // Reading happens inside the try, so a malformed line is counted as a row
                        // error and the loop goes on with the next line.
                        try
                        {
                            // Fields are read by fixed position (0 date, 1 description, 2 original
                            // description, 3 category, 4 amount), not by where the header names
                            // appeared.
                            fields = parser.ReadFields();
                            Type dateType = typeof(DateTime);
                            string methodName = "TryParseExact";
                            object[] lateArgs = new object[5];
                            string[] formats = new string[4];
                            formats[0] = "M/d/yyyy";
                            formats[1] = "M/dd/yyyy";
                            formats[2] = "yyyy-M-d";
                            formats[3] = "yyyy-M-dd";
                            lateArgs[0] = fields[0].Trim();
                            // Only the exact, case-sensitive value "Default" selects the four
                            // built-in formats; any other value is passed as the single exact
                            // format.
                            lateArgs[1] = (Operators.CompareString(dateFormat, "Default", TextCompare: false) != 0) ? (object)dateFormat : formats;
                            // Index 2, the format provider, stays null, so the current culture is
                            // used here, unlike the invariant culture of the positional layout.
                            lateArgs[3] = DateTimeStyles.None;
                            lateArgs[4] = dateTime;
                            // Only the fifth argument, the out result of TryParseExact, is copied
                            // back after the late-bound call.
                            bool[] copyBack = new bool[5]
                            {
                                false,
                                false,
                                false,
                                false,
                                true
                            };
                            // A null instance with a type makes this a call to the static
                            // DateTime.TryParseExact; its boolean result comes back boxed.
                            object parsed = NewLateBinding.LateGet(null, dateType, methodName, lateArgs, null, null, copyBack);
                            if (copyBack[4])
                            {
                                dateTime = Conversions.ToDate(RuntimeHelpers.GetObjectValue(lateArgs[4]));
                            }

                            // A line whose date fails to parse is skipped silently and is not
                            // counted as an error.
                            if (Conversions.ToBoolean(parsed))
                            {
                                row = table.NewRow();
                                dateKey = dateTime.ToString("yyyyMMdd").Trim();
                                row["Date"] = dateTime;
                                row["Amount"] = double.Parse(fields[4].Trim());
                                // Zero counts as DEBIT, since only amounts strictly above zero are
                                // CREDIT.
                                row["TRNTYPE"] = ((decimal.Compare(Conversions.ToDecimal(row["Amount"]), decimal.Zero) > 0) ? "CREDIT" : "DEBIT");
                                if (fitidCounts.ContainsKey(dateKey))
                                {
                                    fitidCounts[dateKey]++;
                                }
                                else
                                {
                                    fitidCounts.Add(dateKey, 1);
                                }

                                // The FITID is "FITID", the yyyyMMdd key and a three-digit per-day
                                // count, so the third row on a day ends in 003.
                                row["FITID"] = $"FITID{dateKey}{fitidCounts[dateKey]:D3}";
                                // The description has runs of whitespace collapsed to one space
                                // before it is joined to the original description with " - ".
                                row["Memo"] = string.Format("{0} - {1}", Regex.Replace(fields[1].Trim(), "\\s+", " "), fields[2].Trim());
                                // Credits take the description as payee; debits and zero amounts
                                // take the original description.
                                row["Payee"] = ((decimal.Compare(Conversions.ToDecimal(row["Amount"]), decimal.Zero) > 0) ? fields[1].Trim() : fields[2].Trim());
                                row["Reference"] = fields[3].Trim();
                                table.Rows.Add(row);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message]++;
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                }
                else
                {
                    while (fields != null || !parser.EndOfData)
                    {
                        try
                        {
                            fields = fields ?? parser.ReadFields();
                            // With "Default" the only format is M/d/yyyy; in this layout the date
                            // is field 2, the memo text field 4, the category field 5 and the
                            // amount field 6.
                            if (DateTime.TryParseExact(fields[2].Trim(), (Operators.CompareString(dateFormat, "Default", TextCompare: false) == 0) ? "M/d/yyyy" : dateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime))
                            {
                                dateKey = dateTime.ToString("yyyyMMdd").Trim();
                                row = table.NewRow();
                                row["Date"] = dateTime;
                                // Every "--" is removed before parsing, so "--12.50" becomes
                                // 12.50; the amount is stored as decimal here, unlike the double
                                // of the other layout.
                                row["Amount"] = decimal.Parse(fields[6].Replace("--", string.Empty).Trim());
                                row["TRNTYPE"] = ((decimal.Compare(Conversions.ToDecimal(row["Amount"]), decimal.Zero) > 0) ? "CREDIT" : "DEBIT");
                                if (fitidCounts.ContainsKey(dateKey))
                                {
                                    fitidCounts[dateKey]++;
                                }
                                else
                                {
                                    fitidCounts.Add(dateKey, 1);
                                }

                                row["FITID"] = $"FITID{dateKey}{fitidCounts[dateKey]:D3}";
                                description = Regex.Replace(fields[4].Trim(), "\\s+", " ");
                                // Positive rows in the "Credit Card Payments" category keep that
                                // category as payee and skip the payee-table step.
                                if (Operators.ConditionalCompareObjectGreater(row["Amount"], 0, TextCompare: false) && fields[5].Equals("Credit Card Payments"))
                                {
                                    row["Memo"] = Regex.Replace(description, "\\s+", " ");
                                    row["Payee"] = fields[5].Trim();
                                }
                                else
                                {
                                    row["Memo"] = string.Format("{0} - {1}", Regex.Replace(description, "\\s+", " "), fields[5].Trim());
                                    // Long descriptions are cut to 25 characters. With a "*" the
                                    // text after the last "*" is kept, so "ABC*HARDWARE STORE
                                    // NUMBER 42" gives "HARDWARE STORE NUMBER". The result is then
                                    // cut at the first run of two or more whitespace characters.
                                    row["Payee"] = Enumerable.First(Regex.Split((description.Length >= 25 && description.Contains("*")) ? Enumerable.Last((IEnumerable<string>)description.Substring(0, 25).Trim().Split('*')).Trim() : ((description.Length > 25) ? description.Substring(0, 25).Trim() : description), "\\s\\s+"));
                                    if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(row["Payee"])) && row["Payee"].ToString().Contains("#"))
                                    {
                                        // Text from the first "#" on is dropped, so "STORE #12"
                                        // becomes "STORE".
                                        row["Payee"] = Enumerable.First(row["Payee"].ToString().Split('#')).Trim();
                                    }

                                    if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(row["Payee"])))
                                    {
                                        IEnumerable<object> payees = Enumerable.Cast<object>((IEnumerable)payeeTable.Rows);
                                        // The names are rebuilt for every row, and the match is
                                        // exact and case-sensitive, so names differing only in
                                        // case are both added.
                                        if (!Enumerable.Contains(payees.Select((object x) => Conversions.ToString(((DataRow)x)["NAME"])).ToArray(), Conversions.ToString(row["Payee"])))
                                        {
                                            // A failed payee insert is counted as an error but
                                            // still lets the transaction row be added.
                                            try
                                            {
                                                payeeRow = payeeTable.NewRow();
                                                payeeRow["NAME"] = RuntimeHelpers.GetObjectValue(row["Payee"]);
                                                payeeTable.Rows.Add(payeeRow);
                                            }
                                            catch (Exception ex)
                                            {
                                                ProjectData.SetProjectError(ex);
                                                if (errors.ContainsKey(ex.Message))
                                                {
                                                    errors[ex.Message]++;
                                                }
                                                else
                                                {
                                                    errors.Add(ex.Message, 1);
                                                }

                                                ProjectData.ClearProjectError();
                                            }
                                        }
                                    }
                                }

                                table.Rows.Add(row);
                            }
                        }
                        catch (Exception ex2)
                        {
                            ProjectData.SetProjectError(ex2);
                            if (errors.ContainsKey(ex2.Message))
                            {
                                errors[ex2.Message]++;
                            }
                            else
                            {
                                errors.Add(ex2.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                        // Clearing fields here keeps the loop condition from reusing a record
                        // after an exception.
                        fields = null;
                    }
                }
            }

            // The errors are shown whether or not anything parsed; with nothing, null is
            // returned.
            if (errors.Keys.Count > 0)
            {
                try
                {
                    // Only the first five distinct messages are listed, without their counts.
                    MessageBox.Show($"The following errors occured:{Environment.NewLine}{Environment.NewLine}{string.Join(Environment.NewLine, Enumerable.Take(Enumerable.ToArray(errors.Keys), 5))}{Environment.NewLine}", "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                catch (Exception ex3)
                {
                    ProjectData.SetProjectError(ex3);
                    ProjectData.ClearProjectError();
                }
            }

            if (table.Rows.Count > 0)
            {
                DataRow accountRow = null;
                progress.Text = "Ready ... ";
                // This sets the sort of the table's default view only; row order in table.Rows is
                // unchanged.
                table.DefaultView.Sort = "Date, FITID ASC";
                IEnumerable<object> allRows = Enumerable.Cast<object>((IEnumerable)table.Rows);
                IEnumerable<object> rowsWithAccount = Enumerable.Where(allRows, (object x) => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Account"])));
                // Only rows with a non-null Account value contribute account names, and each
                // distinct name is handled once.
                string[] accountNames = Enumerable.ToArray(Enumerable.Distinct(Enumerable.ToArray(Enumerable.Select(rowsWithAccount, (object x) => Conversions.ToString(((DataRow)x)["Account"])))));
                for (int accountIndex = 0; accountIndex < accountNames.Length; accountIndex++)
                {
                    string account = accountNames[accountIndex];
                    IEnumerable<object> accountRows = Enumerable.Where(Enumerable.Cast<object>((IEnumerable)table.Rows), (object x) => ((DataRow)x)["Account"].Equals(account));
                    string[] currencies = Enumerable.ToArray(Enumerable.Distinct(Enumerable.ToArray(Enumerable.Select(accountRows, (object x) => Conversions.ToString(((DataRow)x)["Currency"])))));
                    for (int currencyIndex = 0; currencyIndex < currencies.Length; currencyIndex++)
                    {
                        string rowCurrency = currencies[currencyIndex];
                        IEnumerable<object> currencyRows = Enumerable.Where(Enumerable.Cast<object>((IEnumerable)table.Rows), (object x) => Conversions.ToString(((DataRow)x)["Account"]).Equals(account) && Conversions.ToString(((DataRow)x)["Currency"]).Equals(rowCurrency));
                        // One account row is made per distinct account and currency pair, holding
                        // the sum of those rows' amounts; double amounts from the named-column
                        // layout are converted to decimal first.
                        decimal total = Enumerable.Sum(currencyRows.Select((object x) => Conversions.ToDecimal(((DataRow)x)["Amount"])));
                        accountRow = accounts.NewRow();
                        // The values fill the accounts table's columns by position: the account as
                        // both first and second value, then the type, currency and total.
                        accountRow.ItemArray = new object[5] { account, account, "Current Account", rowCurrency, total };
                        accounts.Rows.Add(accountRow);
                    }
                }

                IEnumerable<object> dateSource = Enumerable.Cast<object>((IEnumerable)table.Rows);
                IEnumerable<object> rowsWithDate = Enumerable.Where(dateSource, (object x) => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Date"])));
                IEnumerable<DateTime> rowDates = Enumerable.Select(rowsWithDate, (object x) => Conversions.ToDate(((DataRow)x)["Date"]));
                // Sorted ascending so the first and last entries give the start and end dates;
                // every added row has a parsed date, so the list is not empty here.
                List<DateTime> dates = Enumerable.ToList(Enumerable.OrderBy(rowDates, (DateTime q) => q));
                IEnumerable<object> currencySource = Enumerable.Cast<object>((IEnumerable)table.Rows);
                IEnumerable<object> rowsWithCurrency = Enumerable.Where(currencySource, (object x) => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Currency"])));
                List<string> currencyList = Enumerable.ToList(Enumerable.Distinct(Enumerable.ToArray(Enumerable.Select(rowsWithCurrency, (object x) => Conversions.ToString(((DataRow)x)["Currency"])))));
                // When all rows share exactly one currency, it replaces the caller's currency as
                // the primary currency.
                if (currencyList.Count == 1 && !Enumerable.First(currencyList).Equals(currency))
                {
                    currency = Enumerable.First(currencyList);
                }

                // Runs pending finalizers and a full collection before returning.
                GC.WaitForPendingFinalizers();
                GC.Collect();
                return new Dictionary<string, object>
                {
                    {
                        "startDate",
                        Enumerable.First(dates)
                    },
                    {
                        "endDate",
                        Enumerable.Last(dates)
                    },
                    { "rates", null },
                    { "acType", "CR" },
                    { "priCur", currency },
                    {
                        "multiCurrency",
                        Enumerable.Distinct(Enumerable.Union(currencyList, new string[1] { currency })).Count() > 1
                    },
                    { "accountNumber", null }
                };
            }

            // Returned when no row parsed, even if errors were shown.
            return null;
        }
    }

    /// <summary>
    /// The version from args goes into Tag as a string; AutoSize is off so the 140 by 35 size
    /// holds.
    /// </summary>
    public ToolStripButton GetButton(Dictionary<string, object> args)
    {
        return new ToolStripButton
        {
            Text = "USAA",
            DisplayStyle = ToolStripItemDisplayStyle.Text,
            Tag = Conversions.ToString(args["version"]),
            Size = new Size(140, 35),
            AutoSize = false,
            ForeColor = Color.Transparent,
            AutoToolTip = false
        };
    }
}
