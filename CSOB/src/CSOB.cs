/*
 * Reads a semicolon-delimited bank statement export into caller-supplied DataTables and reports
 * the statement's date range. LoadFile gets everything through the args dictionary. It clears the
 * transaction and account tables, parses each line, adds nonzero transactions with generated
 * FITIDs, and records one ending balance per account in the shared balances dictionary, which it
 * then turns into account rows. Parse failures are tallied by message instead of stopping the
 * load, and are shown only when no transaction survives. GetButton builds the toolbar entry for
 * this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace CSOB
{
    public class CSOB : IBasicInterface
    {
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // The args dictionary must hold these keys with these types; a missing key or a wrong
            // type throws before any parsing starts.
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string primaryCurrency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel lblProgress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> endBalances = (Dictionary<string, double>)args["balances"];
            Dictionary<string, int> columnDictionary = new Dictionary<string, int>()
            {
                {
                    "Date",
                    0
                },
                {
                    "Description",
                    1
                },
                {
                    "Amount",
                    2
                },
                {
                    "Balance",
                    3
                }
            };
            // Per-date counter, so transactions on the same day get distinct FITID suffixes.
            Dictionary<DateTime, int> _seqDict = new Dictionary<DateTime, int>();
            string defAcType = "Current / Checking";
            DataRow ofx = null;
            var errors = new Dictionary<string, int>();
            string[] entries = null;
            CultureInfo enUS = CultureInfo.CreateSpecificCulture("cs-CZ");
            DateTime dte = DateTime.MinValue;
            decimal amt = default;
            double parsedValue;
            // Both tables are emptied first, so a second load replaces rows instead of appending
            // to them.
            table.Rows.Clear();
            accounts.Rows.Clear();
            var payeeTable = (DataTable)args["payeeTable"];
            // The currency from args is replaced here, so the fallback currency and every account
            // row use CZK.
            primaryCurrency = "CZK";
            var nameParts = new FileInfo(filePath).Name.Replace(".csv", string.Empty).Replace(".CSV", string.Empty).Split('-');
            if (nameParts.Count() == 3)
            {
                nameParts = new[] { nameParts[1], nameParts[2] };
            }
            // Fields are decoded as Windows-1252, split on semicolons, and may be wrapped in
            // quotes.
            using (var textFileParser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252))
            {
                HasFieldsEnclosedInQuotes = true,
                Delimiters = new[]
                {
                    ";"
                }
            })
            {
                while (!textFileParser.EndOfData)
                {
                    // Any exception on one line, such as too few fields for the indexes below, is
                    // counted and the loop moves on to the next line.
                    try
                    {
                        entries = textFileParser.ReadFields();
                        // Only lines with more than five fields whose second field is a dd.MM.yyyy
                        // date count as transactions; header and summary lines fail this test and
                        // are skipped without an error.
                        if (entries.Count() > 5 && DateTime.TryParseExact(entries[1].Trim(), new[]
                        {
                            "dd.MM.yyyy"
                        }, null, DateTimeStyles.None, out dte))
                        {
                            ofx = table.NewRow();
                            ofx["Date"] = dte;
                            // Memo and Reference need at least twelve fields; Reference joins
                            // fields 9 to 11 with spaces and trims the ends.
                            ofx["Memo"] = entries.Count() > 11 ? entries[11].Trim() : string.Empty;
                            ofx["Payee"] = !string.IsNullOrEmpty(entries[7].Trim()) ? entries[7].Trim() : string.Empty;
                            ofx["Reference"] = entries.Count() > 11 ? string.Format("{0} {1} {2}", entries[8].Trim(), entries[9].Trim(), entries[10].Trim()).Trim() : string.Empty;
                            // Account numbers are left-padded with asterisks to nine characters,
                            // so "12345" becomes "****12345"; longer ones stay as they are.
                            ofx["Account"] = entries[0].Trim().PadLeft(9, '*');
                            // The currency field is used only when it is exactly three characters
                            // after trimming; otherwise CZK applies.
                            ofx["Currency"] = !string.IsNullOrEmpty(entries[3].Trim()) && entries[3].Trim().Length == 3 ? entries[3].Trim() : primaryCurrency;
                            // The amount is parsed with Czech formatting, so "-250,50" gives
                            // -250.5; a failed parse leaves 0, which the zero check below then
                            // drops.
                            bool amountParsed = double.TryParse(entries[2], NumberStyles.Any, enUS, out parsedValue);
                            amt = new decimal(parsedValue);
                            ofx["Amount"] = amountParsed ? amt : decimal.Zero;
                            // Negative amounts are debits; zero and positive amounts are credits.
                            ofx["TRNTYPE"] = Operators.ConditionalCompareObjectLess(ofx["Amount"], 0, false) ? "DEBIT" : "CREDIT";
                            if (_seqDict.ContainsKey(dte))
                            {
                                _seqDict[dte]++;
                            }
                            else
                            {
                                _seqDict.Add(dte, 1);
                            }
                            // FITID is "FITID" plus the date as yyyyMMdd plus a three-digit
                            // counter, so the third row on a date ends in 003. The counter
                            // advances before the zero check, so a skipped zero-amount row still
                            // uses up a number.
                            ofx["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", dte, _seqDict[dte]);
                            // Zero-amount rows are built but never added to the table.
                            if (decimal.Compare(Conversions.ToDecimal(ofx["Amount"]), decimal.Zero) != 0)
                            {
                                table.Rows.Add(ofx);
                            }
                            // The ending balance comes from field 5 of the first row seen for each
                            // account; later rows for that account don't change it, and
                            // zero-amount rows still count.
                            if (!endBalances.ContainsKey(entries[0].Trim().PadLeft(9, '*')))
                            {
                                bool balanceParsed = double.TryParse(entries[4].Trim(), NumberStyles.Any, enUS, out parsedValue);
                                amt = new decimal(parsedValue);
                                endBalances.Add(entries[0].Trim().PadLeft(9, '*'), Convert.ToDouble(balanceParsed ? amt : decimal.Zero));
                            }
                        }
                    }
                    catch (Exception ex2)
                    {
                        ProjectData.SetProjectError(ex2);
                        Exception ex = ex2;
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
                // With no rows, the status label reports failure, the tallied errors are shown as
                // "message (count)" lines, and null is returned instead of a result dictionary.
                if (table.Rows.Count == 0)
                {
                    lblProgress.Text = "ERROR: File does not contain any transactions that were successfully parsed.";
                    if (errors.Count > 0)
                    {
                        var sb = new System.Text.StringBuilder();
                        Array.ForEach(errors.Keys.ToArray(), x => sb.Append(x + " (" + errors[x] + ")\r\n"));
                        MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        sb.Length = 0;
                        errors.Clear();
                    }
                    return null;
                }
                // Reads the column at ordinal 1 of each row as a date and sorts ascending, so
                // First and Last give the statement's span.
                DateTime[] array = (from q in table.AsEnumerable().Select(x => Conversions.ToDate(x[1]))
                                    orderby q
                                    select q).ToArray();
                // One account row per balance entry: the number twice, the fixed account type, CZK
                // and the ending balance.
                foreach (string text in endBalances.Keys)
                {
                    DataRow dataRow = accounts.NewRow();
                    dataRow.ItemArray = new object[]
                    {
                text.PadLeft(9, '*'),
                text.PadLeft(9, '*'),
                defAcType,
                primaryCurrency,
                endBalances[text]
                    };
                    accounts.Rows.Add(dataRow);
                }
                // Result for the caller: the date range, account type code CR, a single currency,
                // and no single account number.
                return new Dictionary<string, object>
        {
            {
                "startDate",
                array.First()
            },
            {
                "endDate",
                array.Last()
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
                "priCur",
                primaryCurrency
            },
            {
                "accountNumber",
                null
            }
        };
            }
        }


        /// <summary>
        /// Returns a fixed-size, text-only button labelled for this importer, with the version
        /// passed in args stored in its Tag.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "CSOB (CZ)",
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
