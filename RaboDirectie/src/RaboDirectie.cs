/*
 * Imports a comma-separated bank export into a transaction DataTable supplied by the caller,
 * through a two-method interface that a host program calls. GetButton builds the toolbar entry,
 * and LoadFile does the import. LoadFile takes every input from a string-keyed dictionary and
 * clears the transaction and account tables. It then turns each dated line into a row by field
 * position and gathers rejected rows into one message box. Finally it registers one account and
 * returns the date range and currency summary, or null when no row was added.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;

namespace RaboDirectie
{
    public class RaboDirectie : IBasicInterface
    {
        public RaboDirectie() { }

        /// <summary>
        /// Needs a "version" entry in args, which is stored in the button's Tag; with AutoSize off,
        /// the button keeps its fixed 140 by 35 size.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Rabo Direct (IE)",
                DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
                ImageScaling = ToolStripItemImageScaling.SizeToFit,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Every key read below must be present in args, or the indexer throws
        /// KeyNotFoundException; a value of the wrong type throws InvalidCastException at its cast.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> returnValues;
            var table = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var priCur = (DataGridViewComboBoxCell)args["priCur"];
            var dateFormat = Conversions.ToString(args["dateFormat"]);
            var accounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];

            var groups = ((DataTable)args["payeeTable"]).Rows.Cast<DataRow>().Select(x => Conversions.ToString(x["NAME"]));

            // Emptying both tables first keeps rows from an earlier load out of this file's
            // results.
            table.Rows.Clear();
            accounts.Rows.Clear();
            var row = null as DataRow;
            var dateTime = DateTime.MinValue;
            string[] fieldData = null;

            var errStr = new StringBuilder();

            // Maps the trimmed, lower-cased type text in field 2 to TRNTYPE; for example "Payment
            // In " becomes CREDIT, while unlisted text such as "transfer" falls back to DEBIT.
            var tt = new Dictionary<string, string>
            {
                {"payment in", "CREDIT"},
                {"payment out", "DEBIT"},
                {"interest", "INT"},
                {"dirt", "INT"}
            };

            // Quoted fields are honoured, so a comma inside quotes stays part of its field instead
            // of splitting it.
            using (var reader = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                reader.HasFieldsEnclosedInQuotes = true;
                reader.Delimiters = new[] { "," };
                while (!reader.EndOfData)
                {
                    fieldData = reader.ReadFields();

                    // Either branch reads to the end of the file, so the outer loop body runs
                    // once. The file's first line is tested here but never turned into a row.
                    if (new[] { "Account number", "Operation number" }.Contains(fieldData[0].Trim()))
                    {
                        do
                        {
                            // The Account column default applies only to rows created after it is
                            // set. Rows made earlier keep the previous default, and the last value
                            // seen also names the registered account.
                            if (Operators.CompareString(fieldData[0].Trim(), "Account number", false) == 0)
                            {
                                table.Columns["Account"].DefaultValue = fieldData[1].Trim();
                            }
                            fieldData = reader.ReadFields();
                            // Only lines whose field 1 parses as d-M-yyyy or d/M/yyyy become rows;
                            // "5-3-2021" gives 5 March 2021, and header or text lines are skipped.
                            if (DateTime.TryParseExact(fieldData[1].Trim(), new[] { "d-M-yyyy", "d/M/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime))
                            {
                                row = table.NewRow();
                                row["Date"] = dateTime;
                                row["FITID"] = fieldData[10].Trim();
                                // Uses en-US rules with NumberStyles.Any, so "1,234.50" gives
                                // 1234.50 and "(12.00)" gives -12.00; unparsable text throws
                                // FormatException out of LoadFile.
                                row["Amount"] = decimal.Parse(fieldData[3].Trim(), NumberStyles.Any, new CultureInfo("en-US"));
                                // Flips the sign of "dirt" lines, so 12.50 is stored as -12.50,
                                // and the type map files them as INT.
                                if (fieldData[2].Trim().ToLower().Equals("dirt"))
                                {
                                    row["Amount"] = decimal.Multiply(Conversions.ToDecimal(row["Amount"]), decimal.MinusOne);
                                }
                                row["Currency"] = fieldData[4].Trim();
                                row["TRNTYPE"] = tt.ContainsKey(fieldData[2].Trim().ToLower()) ? tt[fieldData[2].Trim().ToLower()] : "DEBIT";
                                // When field 7 holds a payee, field 8 is the reference and fields
                                // 6 and 9 form the memo; "Fee" and "March" give "Fee - March", and
                                // two empty fields give an empty memo.
                                if (!string.IsNullOrEmpty(fieldData[7].Trim()))
                                {
                                    row["Payee"] = fieldData[7].Trim();
                                    if (!string.IsNullOrEmpty(fieldData[8].Trim()))
                                    {
                                        row["Reference"] = fieldData[8].Trim();
                                    }
                                    row["Memo"] = string.Join(" - ", new[] { fieldData[6].Trim(), fieldData[9].Trim() }.Where(x => !string.IsNullOrEmpty(x)).Select(x => x).ToArray());
                                }
                                else
                                {
                                    // Without a field 7 payee, field 9 becomes the payee and field
                                    // 8 the memo.
                                    if (!string.IsNullOrEmpty(fieldData[9].Trim()))
                                    {
                                        row["Payee"] = fieldData[9].Trim();
                                    }

                                    if (!string.IsNullOrEmpty(fieldData[8].Trim()))
                                    {
                                        row["Memo"] = fieldData[8].Trim();
                                    }
                                }

                                // A row the table rejects only adds its message to errStr, so one
                                // bad line does not stop the import.
                                try
                                {
                                    table.Rows.Add(row);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var expr = ex;
                                    errStr.Append(expr.Message + "\r");
                                    ProjectData.ClearProjectError();
                                }
                            }
                        } while (!reader.EndOfData);
                    }
                    else
                    {
                        // Files without the header line get the same date, FITID, amount, currency
                        // and type mapping, but no sign flip and no payee, reference or memo.
                        while (!reader.EndOfData)
                        {
                            fieldData = reader.ReadFields();
                            if (DateTime.TryParseExact(fieldData[1].Trim(), new[] { "d-M-yyyy", "d/M/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime))
                            {
                                row = table.NewRow();
                                row["Date"] = dateTime;
                                row["FITID"] = fieldData[10].Trim();
                                row["Amount"] = decimal.Parse(fieldData[3].Trim(), NumberStyles.Any, new CultureInfo("en-US"));
                                row["Currency"] = fieldData[4].Trim();
                                row["TRNTYPE"] = tt.ContainsKey(fieldData[2].Trim().ToLower()) ? tt[fieldData[2].Trim().ToLower()] : "DEBIT";
                                try
                                {
                                    table.Rows.Add(row);
                                }
                                catch (Exception ex)
                                {
                                    ProjectData.SetProjectError(ex);
                                    var expr = ex;
                                    errStr.Append(expr.Message + "\r");
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }
                }
            }

            // All rejections appear together in one box, one message per line.
            if (errStr.Length > 0)
            {
                MessageBox.Show(errStr.ToString());
            }

            if (table.Rows.Count > 0)
            {
                // The sort changes only the DefaultView order, not the order of table.Rows used
                // below.
                table.DefaultView.Sort = "Date, FITID ASC";
                var allRows = table.Rows.Cast<object>().Select(x => (DataRow)x);
                var distinctCurrs = allRows.Where(x => !Information.IsDBNull(x["Currency"]))
                                            .Select(x => Conversions.ToString(x["Currency"]))
                                            .ToList()
                                            .Distinct();
                // Registers one account whose first two values are the Account column default,
                // tagged "Credit Card", using the first distinct currency met.
                accounts.Rows.Add(new object[] { table.Columns["Account"].DefaultValue, table.Columns["Account"].DefaultValue, "Credit Card", distinctCurrs.First(), 0, 1 });
                // Reads column index 1 by position; after ordering, the first and last entries are
                // the earliest and latest dates returned.
                var dateRange = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
                progress.Text = "Ready ...";
                // multiCurrency is true only when more than one distinct currency code was
                // imported.
                returnValues = new Dictionary<string, object>
                {
                    {"startDate", dateRange.First()},
                    {"endDate", dateRange.Last()},
                    {"acType", "CC"},
                    {"multiCurrency", distinctCurrs.Count() > 1},
                    {"accountNumber", null}
                };
            }
            else
            {
                // With no imported rows, the accounts table stays empty and the progress text is
                // left unchanged.
                returnValues = null;
            }

            return returnValues;
        }
    }

    /// <summary>
    /// The contract the host uses to call an importer: one method to build its toolbar button and
    /// one to load a file, each taking its inputs as named dictionary entries.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
