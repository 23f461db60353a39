/*
 * Imports a semicolon-separated bank export into caller-supplied DataTables and reports the
 * statement's date range, account type and primary currency. LoadFile first scans the leading
 * lines for the card account, the closing balance and the header row, then turns each later line
 * whose first field parses as a date into a transaction row, and finally adds one account row.
 * Parse errors from both reading loops are counted in one shared dictionary and shown once at the
 * end. GetButton supplies the toolbar button, and the two methods together make up
 * IBasicInterface.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.ComponentModel;

namespace ComDirect
{
    public class ComDirect : IBasicInterface
    {
        /// <summary>
        /// Inputs come from args by fixed keys; iTable and accTable are cleared and refilled in
        /// place, so the caller sees the results through its own tables. Returns null when no
        /// transaction row was read.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable iTable = (DataTable)args["table"];
            string file = Conversions.ToString(args["filePath"]);
            string currCode = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accTable = (DataTable)args["accounts"];
            DataTable payeeTable = (DataTable)args["payeeTable"];
            Dictionary<string, Dictionary<DateTime, decimal>> FXDictionary = (Dictionary<string, Dictionary<DateTime, decimal>>)args["FXDictionary"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            // Counts rows per booking date so that each row of a day gets its own sequence number
            // in its FITID.
            var refCdict = new Dictionary<DateTime, int>();
            var refHdict = new Dictionary<string, TimeZoneInfo>();
            DataRow iRow = null;
            string[] iFields = null;
            var iDict = new Dictionary<string, int>();
            DateTime valueDate = DateTime.MinValue;
            var TRNBAL = new Dictionary<string, decimal>();
            iTable.Rows.Clear();
            accTable.Rows.Clear();
            var retDict = new Dictionary<string, object>();
            DateTime d = DateTime.MinValue;
            //find header
            string[] entry = null;
            var colDict = new Dictionary<string, int>();
            decimal bal = default(decimal);
            // Stays the checking type unless a Visa-card title line is found in the header
            // section.
            string perType = "Current / Checking";
            // Code page 1252 lets labels with umlauts, such as "Umsätze" and "Empfänger", match
            // the literals used below.
            using (TextFieldParser tfParser = new TextFieldParser(file, System.Text.Encoding.GetEncoding(1252)))
            {
                tfParser.HasFieldsEnclosedInQuotes = true;
                tfParser.Delimiters = new string[] { ";" };
                // errors is the same dictionary as iDict, so messages counted here also appear in
                // the message box at the end.
                var errors = iDict;
                // Lines before the header are only scanned for metadata; the loop ends after the
                // row whose first field is "Buchungstag", or at end of data.
                do
                {
                    try
                    {
                        entry = tfParser.ReadFields();
                        // get account number and last balance
                        if (entry[0].StartsWith("Umsätze Visa-Karte"))
                        {
                            // The match runs from the first ")" to the next "("; for a title like
                            // "A (b) 1234 (c)" it yields "1234" once the brackets are removed and
                            // the text is trimmed.
                            defAccount = Regex.Match(entry[0], @"\).*?\(").Groups[0].Value.Replace("(", string.Empty).Replace(")", string.Empty).Trim();
                            perType = "Credit Card";
                        }
                        if (entry.Contains("Neuer Kontostand"))
                        {
                            // Drops the last three characters of the value, measured on the
                            // untrimmed field, and parses the rest with German number rules, so
                            // "1.234,56" becomes 1234.56.
                            bal = decimal.Parse(entry[1].Trim().Substring(0, entry[1].Length - 3), NumberStyles.Any, new CultureInfo("de-DE"));
                        }
                        if (entry.Contains("Buchungstag"))
                        {
                            iFields = entry;
                            // The amount column is the first header starting with "Umsatz in";
                            // when none exists, IndexOf of null gives -1 and no lines are read
                            // later.
                            colDict.Add("Amount", Array.IndexOf(iFields, iFields.Where(x => x.StartsWith("Umsatz in")).Select(x => x).FirstOrDefault()));
                            // The currency code is the last three characters of that header, so
                            // "Umsatz in EUR" gives "EUR"; with no such header currCode becomes
                            // null.
                            currCode = iFields.Where(x => x.StartsWith("Umsatz in")).Select(x => x).FirstOrDefault()?.Trim().Substring(iFields.Where(x => x.StartsWith("Umsatz in")).Select(x => x).FirstOrDefault().Trim().Length - 3);

                            // catch column headers
                        }
                    }
                    catch (MalformedLineException ex)
                    {
                        // Each distinct message is counted rather than listed once per failing
                        // line.
                        if (errors.ContainsKey(ex.Message))
                        {
                            errors[ex.Message] += 1;
                        }
                        else
                        {
                            errors.Add(ex.Message, 1);
                        }
                    }
                    catch (ArgumentNullException ex)
                    {
                    }
                    catch (ArgumentException ex)
                    {
                    }
                } while (!(entry[0].Trim().Equals("Buchungstag") || tfParser.EndOfData));

                // An account such as "4711" becomes "*********4711"; a missing account or the
                // literal "1234567890" becomes that number followed by the currency code.
                defAccount = Information.IsNothing(defAccount) || Operators.CompareString(defAccount, "1234567890", false) == 0 ? string.Format("1234567890{0}", currCode) : defAccount.PadLeft(13, '*');

                string narr = null;
                // read lines
                if (colDict.ContainsKey("Amount") && colDict["Amount"] != -1)
                {
                    while (!tfParser.EndOfData)
                    {
                        try
                        {
                            entry = tfParser.ReadFields();
                            // "Default" maps to the pattern "dd.M.yyyy", and the null provider
                            // means the current culture; lines whose first field is not a date are
                            // skipped without any error.
                            if (DateTime.TryParseExact(entry[0].Trim(), Operators.CompareString(dateFormat, "Default", false) == 0 ? "dd.M.yyyy" : dateFormat, null, DateTimeStyles.None, out d))
                            {
                                if (refCdict.ContainsKey(d))
                                {
                                    refCdict[d]++;
                                }
                                else
                                {
                                    refCdict.Add(d, 1);
                                }

                                iRow = iTable.NewRow();
                                iRow["Date"] = d;
                                // Amounts use German formatting, with the comma as the decimal
                                // separator.
                                iRow["Amount"] = decimal.Parse(entry[colDict["Amount"]].Trim(), NumberStyles.Any, new CultureInfo("de-DE"));
                                // A zero amount is treated as DEBIT.
                                iRow["TRNTYPE"] = Conversions.ToDecimal(iRow["Amount"]).CompareTo(decimal.Zero) > 0 ? "CREDIT" : "DEBIT";
                                // The third row on one day ends in "003"; because numbering
                                // follows file order, reordering lines changes the IDs.
                                iRow["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", d, refCdict[d]);
                                iRow["Currency"] = currCode;
                                iRow["Account"] = defAccount;
                                // Columns are located by header name, so the column order in the
                                // file does not matter.
                                if (iFields.Contains("Referenz"))
                                {
                                    iRow["Reference"] = entry[Array.IndexOf(iFields, "Referenz")].Trim();
                                }

                                if (iFields.Contains("Buchungstext"))
                                {
                                    narr = entry[Array.IndexOf(iFields, "Buchungstext")].Trim();
                                    iRow["Memo"] = narr;

                                    // With a Referenz column, the whole booking text becomes the
                                    // payee; otherwise the payee is cut from the labelled parts of
                                    // the text.
                                    if (iFields.Contains("Referenz"))
                                    {
                                        iRow["Payee"] = narr;
                                    }
                                    else if (narr.Contains("Auftraggeber") && narr.Contains("Buchungstext"))
                                    {
                                        // Keeps the text from "Auftraggeber" up to the following
                                        // "Buchungstext" label.
                                        iRow["Payee"] = narr.Substring(narr.IndexOf("Auftraggeber")).Split(new[] { "Buchungstext" }, StringSplitOptions.None).First().Replace("Auftraggeber:", string.Empty).Trim();
                                    }
                                    else if (narr.Contains("Empfänger") && narr.Contains("Buchungstext"))
                                    {
                                        iRow["Payee"] = narr.Substring(narr.IndexOf("Empfänger")).Split(new[] { "Buchungstext" }, StringSplitOptions.None).First().Replace("Empfänger:", string.Empty).Trim();
                                    }
                                }

                                if (iTable.Columns.Contains("valueDate"))
                                {
                                    // The value date is always taken from the second field, and d
                                    // is reused only after the booking date and FITID have been
                                    // stored.
                                    if (DateTime.TryParseExact(entry[1].Trim(), Operators.CompareString(dateFormat, "Default", false) == 0 ? "dd.M.yyyy" : dateFormat, null, DateTimeStyles.None, out d))
                                    {
                                        iRow["valueDate"] = d;
                                    }
                                }
                                // Rows.Add can throw ConstraintException when the table's
                                // constraints reject the row; the handler below counts it and the
                                // row is left out.
                                iTable.Rows.Add(iRow);
                            }
                        }
                        catch (MalformedLineException ex)
                        {
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message] += 1;
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }
                        }
                        catch (ArgumentNullException ex)
                        {
                        }
                        catch (ConstraintException ex)
                        {
                            // A rejected duplicate is recorded by its message, and reading
                            // continues with the next line.
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message] += 1;
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }

                            // skip duplicates
                        }
                        catch (ArgumentException ex)
                        {
                        }
                    }
                }               // Loop through lines
            }

            // Only the first five distinct error messages are shown, whether or not rows were
            // read; with none, the caller then receives null.
            if (iDict.Keys.Count > 0)
            {
                try
                {
                    _ = MessageBox.Show(string.Format("The following errors occured:{0}{1}{2}{3}", "\r\n", "\r\n", string.Join("\r\n", iDict.Keys.ToArray().Take(5)), "\r\n"), "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                catch (InvalidEnumArgumentException ex)
                {
                }
                catch (InvalidOperationException ex)
                {
                }
                catch (ArgumentNullException ex)
                {
                }
            }

            // The account row and the summary are produced only when at least one transaction row
            // was read.
            if (iTable.Rows.Count > 0)
            {
                DataRow accRow = null;
                progress.Text = "Ready ... ";

                // Sorting affects only DefaultView; the order of Rows is unchanged.
                iTable.DefaultView.Sort = "Date, FITID ASC";

                // Every row was given the same account, so the first row's value is taken.
                defAccount = iTable.Rows.Cast<DataRow>().Select(x => Conversions.ToString(x["Account"])).FirstOrDefault();
                accRow = accTable.NewRow();
                // Values follow accTable's column order: the account twice, then type, currency
                // and closing balance, which is zero when no "Neuer Kontostand" line was seen.
                accRow.ItemArray = new object[] { defAccount, defAccount, perType, currCode, bal };
                accTable.Rows.Add(accRow);

                // Sorted booking dates supply the start and end of the statement period.
                var sDates = iTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Date"]))
                    .Select(x => Conversions.ToDate(((DataRow)x)["Date"])).OrderBy(q => q).ToList();
                var cCodes = iTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToArray().Distinct().ToList();
                // A single currency found among the rows replaces currCode when the two differ.
                if (cCodes.Count == 1 && !cCodes.First().Equals(currCode)) currCode = cCodes.First();

                GC.WaitForPendingFinalizers();
                GC.Collect();

                // acType is "CR" for the checking type and "CC" for a credit card; multiCurrency
                // is true when the row currencies and the primary one together hold more than one
                // code.
                return new Dictionary<string, object>
                    {
                        { "startDate", sDates.First() },
                        { "endDate", sDates.Last() },
                        { "rates", null },
                        { "acType", perType.StartsWith("Current")? "CR" : "CC" },
                        { "priCur", currCode },
                        { "multiCurrency", (cCodes.Union(new[] { currCode }).Distinct().Count() > 1) },
                        { "accountNumber", null }
                    };
            }
            else
            {
                return null;
            }
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Returns a text-only button fixed at 140 by 35 pixels, whose Tag carries the version
            // string from args.
            return new ToolStripButton
            {
                Text = "ComDirect (DE)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };
        }
    }

    /// <summary>
    /// Both members take a loosely typed argument dictionary, so callers and implementations must
    /// agree on its keys.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
