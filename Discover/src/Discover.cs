/*
 * Imports a comma-separated card statement into the caller's transaction table and reports the
 * result. LoadFile empties the passed tables. Each line whose first field parses as a date becomes
 * a row with a signed amount, type, memo, payee and a per-date FITID, and the message of each line
 * that throws is tallied. After reading, up to five distinct messages are shown. If any rows were
 * added, one summary account row is appended and a dictionary of date range and currency flags is
 * returned. GetButton builds the toolbar entry for this importer.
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
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace Discover
{
    public class Discover : IBasicInterface
    {
        public Discover()
        {
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Each key must be present in args or the indexer throws before any table is touched;
            // progress and payeeTable are cast and discarded, so they must still exist with the
            // right type.
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            string defaultAccount = Conversions.ToString(args["defAccount"]);
            _ = (ToolStripStatusLabel)args["progress"];
            // Counts rows per parsed date so each row gets a running sequence number for its
            // FITID.
            Dictionary<DateTime, int> duplicate = new Dictionary<DateTime, int>();
            _ = (DataTable)args["payeeTable"];

            // Both caller tables are emptied first, so a load replaces earlier results rather than
            // appending to them.
            table.Rows.Clear();
            accounts.Rows.Clear();

            string[] currentRow = null;
            Dictionary<string, int> errMessage = new Dictionary<string, int>();
            DateTime parsedDate, parsedValDate;
            DataRow newRow = null;
            var ciINV = CultureInfo.GetCultureInfo("en-US");
            // Reads the file as Windows-1252; quoted fields may hold commas.
            using (var MyReader = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
            {
                MyReader.HasFieldsEnclosedInQuotes = true;
                MyReader.Delimiters = new string[] { "," };

                while (!MyReader.EndOfData)
                {
                    try
                    {
                        currentRow = MyReader.ReadFields();

                        bool dateParsed;
                        // A custom format is parsed with the current culture; lines whose first
                        // field is not a date, such as a header, are skipped without counting as
                        // errors.
                        if (dateFormat != "Default")
                            dateParsed = DateTime.TryParseExact(currentRow[0].Trim(), dateFormat, null, DateTimeStyles.None, out parsedDate);
                        else
                            dateParsed = DateTime.TryParseExact(currentRow[0].Trim(), new string[] { "M/d/yyyy", "M/dd/yyyy" }, ciINV, DateTimeStyles.None, out parsedDate);

                        if (dateParsed)
                        {
                            newRow = table.NewRow();
                            newRow["Date"] = parsedDate;

                            bool valDateParsed;
                            if (dateFormat != "Default")
                                valDateParsed = DateTime.TryParseExact(currentRow[1].Trim(), dateFormat, null, DateTimeStyles.None, out parsedValDate);
                            else
                                valDateParsed = DateTime.TryParseExact(currentRow[1].Trim(), new string[] { "M/d/yyyy", "M/dd/yyyy" }, ciINV, DateTimeStyles.None, out parsedValDate);

                            // If the second field does not parse, valueDate is left unset and the
                            // line still imports.
                            if (valDateParsed)
                                newRow["valueDate"] = parsedValDate;

                            // The sign is flipped: a charge of 12.50 becomes -12.5 and a payment
                            // of -20.00 becomes 20; en-US currency style also accepts a dollar
                            // sign and parentheses. A bad amount or a line with fewer than five
                            // fields throws, so that row is never added.
                            newRow["Amount"] = (double.Parse(currentRow[3].Trim(), NumberStyles.Currency, ciINV) * -1);
                            // An amount of zero is typed DEBIT.
                            newRow["TRNTYPE"] = (Conversions.ToDouble(newRow["Amount"]) > 0) ? "CREDIT" : "DEBIT";
                            // The outer Trim drops the joining space when the fourth field is
                            // empty.
                            newRow["Memo"] = string.Format("{0} {1}", currentRow[2].Trim(), currentRow[4].Trim()).Trim();

                            // Only charges, negative after the flip, get a payee; credits leave it
                            // unset.
                            if (Conversions.ToDouble(newRow["Amount"]) < 0)
                                newRow["Payee"] = currentRow[2].Trim();

                            if (duplicate.ContainsKey(Conversions.ToDate(newRow["Date"])))
                                duplicate[Conversions.ToDate(newRow["Date"])] += 1;
                            else
                                duplicate.Add(Conversions.ToDate(newRow["Date"]), 1);
                            // For example, the third row with the same date gets FITID, the date
                            // as yyyyMMdd, then 003; ids depend on file order, and past 999 the
                            // counter widens to four digits.
                            newRow["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", Conversions.ToDate(newRow["Date"]), duplicate[Conversions.ToDate(newRow["Date"])]);

                            table.Rows.Add(newRow);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failing line is skipped and its message counted, so reading continues
                        // with the next line.
                        ProjectData.SetProjectError(ex);
                        Exception e = ex;

                        if (errMessage.ContainsKey(e.Message))
                            errMessage[e.Message] += 1;
                        else
                            errMessage.Add(e.Message, 1);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            // The first five distinct error messages are shown, whether or not rows were
            // imported; with none, null is returned.
            if (errMessage.Keys.Count > 0)
            {
                try
                {
                    MessageBox.Show(string.Format("The following errors occured:{0}{1}{2}{3}", "\r\n", "\r\n", string.Join("\r\n", (from x in errMessage.Keys.ToArray()
                                                                                                                                      select x).Take(5)), "\r\n"), "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                catch (Exception ex1)
                {
                    // A failure to show the dialog is ignored so the import still completes.
                    ProjectData.SetProjectError(ex1);
                    Exception ex2 = ex1;
                    ProjectData.ClearProjectError();
                }
            }

            if (table.Rows.Count > 0)
            {
                DataRow dataRow = accounts.NewRow();
                // Values fill columns by position, so their order must match the accounts table;
                // the balance is the sum of signed amounts, e.g. -12.5 and 20 give 7.5.
                dataRow.ItemArray = new object[] { defaultAccount, defaultAccount, "Credit Card", currency, table.Rows.Cast<object>().Select((Func<object, DataRow>)(x => (DataRow)x)).Sum(delegate (DataRow x)
                {
                    return Conversions.ToDouble(x["Amount"]);
                }), 1 };
                accounts.Rows.Add(dataRow);

                // Every added row has a Date, so the sorted list is non-empty and gives the start
                // and end of the range.
                List<DateTime> allDates = table.Rows.Cast<object>().Where(delegate (object x)
                {
                    bool result = Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Date"])) ? false : true;
                    return result;
                }).Select(delegate (object x)
                {
                    return Conversions.ToDate(((DataRow)x)["Date"]);
                }).OrderBy((DateTime q) => q).ToList();

                List<string> allCurrencies = (from x in table.Rows.Cast<object>().Where(delegate (object x)
                {
                    bool result = Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Currency"])) ? false : true;
                    return result;
                })
                                               select Conversions.ToString(((DataRow)x)["Currency"])).ToArray().Distinct().ToList();

                // When all non-null row currencies agree, that code replaces the one passed in.
                if (allCurrencies.Count == 1 && !allCurrencies.First().Equals(currency))
                    currency = allCurrencies.First();

                GC.WaitForPendingFinalizers();
                GC.Collect();

                Dictionary<string, object> returnArgs = new Dictionary<string, object>();
                returnArgs.Add("startDate", allDates.First());
                returnArgs.Add("endDate", allDates.Last());
                returnArgs.Add("rates", null);
                returnArgs.Add("acType", "CC");
                returnArgs.Add("priCur", currency);
                // A single row currency has already replaced the primary one, so this is true only
                // when rows carry two or more distinct currencies.
                returnArgs.Add("multiCurrency", allCurrencies.Union(new string[] { currency }).Distinct().Count() > 1);
                returnArgs.Add("accountNumber", null);
                return returnArgs;
            }
            return null;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Tag carries the version string from args, and the fixed 140 by 35 size holds because
            // AutoSize is off.
            return new ToolStripButton
            {
                Text = "Discover (US)",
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
