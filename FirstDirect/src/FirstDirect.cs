/*
 * Reads a comma-separated bank statement and fills the caller's transaction and account tables.
 * LoadFile takes its tables, file path, currency, account name, status label and balances
 * dictionary from the args map and clears both tables. It reads the header line to choose a three-
 * or four-column layout, then turns each dated line into a transaction row keyed by a per-day
 * sequence number. Bad lines are counted by reason and shown together in one message box after the
 * file is read. It returns a summary map of dates, account type and balances, or null when no
 * transaction was kept, while GetButton builds the toolbar button for this loader.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Globalization;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Text.RegularExpressions;

namespace FirstDirect
{

    public class FirstDirect : IBasicInterface
    {

        public FirstDirect()
        {
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> LoadFileRet = default;
            DataTable dataTable = (DataTable)args["table"];
            Dictionary<string, int> Errors = new Dictionary<string, int>();
            Dictionary<string, object> result = default;
            string path = Conversions.ToString(args["filePath"]);
            string priCur = Conversions.ToString(args["currency"]);

            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);


            // progress bar
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];

            // balances is the caller's own dictionary and is filled in place, so a balance already
            // in it is kept and the file's balance is not read.
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            Dictionary<string, int> Headings = new Dictionary<string, int>()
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
            // Number of lines seen per date, used to build FITIDs that differ within a day.
            var count = new Dictionary<DateTime, int>();


            // Default account type; a file name whose account part contains a space switches it to
            // credit card.
            string acType = "Current / Checking";

            // Both tables are cleared first, so each load replaces earlier results rather than
            // adding to them.
            dataTable.Rows.Clear();
            accounts.Rows.Clear();

            string filename = Path.GetFileName(path);
            // A name such as statement_12345678.csv yields the account 12345678: the last
            // underscore-separated part, lowercased, with .csv removed, overrides the defAccount
            // argument.
            if (filename.Contains("_") && filename.Split('_').Last().Length > 0)
            {
                defAccount = filename.Split('_').Last().ToLower().Replace(".csv", string.Empty);
                acType = defAccount.Contains(" ") ? "Credit card" : "Current / Checking";
            }

            // Four-column layout by position: date, description, amount, balance; the header's
            // names are never matched, only its field count.
            Headings = new Dictionary<string, int>()
            {
                {
                    "Date",
                    0
                },
                {
                    "Amount",
                    2
                },
                {
                    "Description",
                    1
                },
                {
                    "Balance",
                    3
                }
            };

            DataRow dataRow = null;

            Errors = new Dictionary<string, int>();
            string[] parts = null;
            // en-GB makes day-first dates and month abbreviations such as Mar parse, and is also
            // used for amounts.
            var CI = CultureInfo.CreateSpecificCulture("en-GB");
            DateTime ADate = DateTime.MinValue;

            decimal dec = default;

            // Code page 1252 decodes the file; quoted fields let commas inside a description stay
            // in one field.
            using (var transaction = new TextFieldParser(path, Encoding.GetEncoding(1252)))
            {
                transaction.HasFieldsEnclosedInQuotes = true;
                transaction.Delimiters = new string[] { "," };
                // The first line is read as a header and never becomes a transaction; blank fields
                // are dropped before counting, so a trailing comma adds no column.
                parts = transaction.ReadFields();
                parts = parts.Where(x => !string.IsNullOrEmpty(x.Trim())).Select(x => x.Trim()).ToArray();
                if (parts.Count() == 3)
                {
                    // No balance column
                    Headings = new Dictionary<string, int>()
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
                        }
                    };
                }
                // Each line has its own try, so one bad line is counted and skipped without
                // stopping the load.
                while (transaction.EndOfData == false)
                {
                    try
                    {
                        parts = transaction.ReadFields();
                        ADate = DateTime.MinValue;
                        dec = 0;
                        // Lines whose first field is not a date in one of these forms, e.g.
                        // 5/3/2023 or 05 Mar 2023, are skipped and counted under Unable to parse
                        // date.
                        if (DateTime.TryParseExact(parts[Headings["Date"]], new[] { "d/M/yyyy", "dd/M/yyyy", "d MMM yyyy", "dd MMM yyyy" }, CI, DateTimeStyles.None, out ADate))
                        {
                            dataRow = dataTable.NewRow();
                            foreach (string f in Headings.Keys)
                            {
                                switch (f ?? "")
                                {
                                    case "Date":
                                        {
                                            dataRow["Date"] = ADate;
                                            break;
                                        }
                                    case "Description":
                                        {
                                            // A tab, if present, becomes the separator; otherwise
                                            // runs of two or more spaces do, so SHOP  LONDON gives
                                            // the memo SHOP - LONDON.
                                            dataRow["Memo"] = Regex.Replace(parts[Headings[f]], parts[Headings[f]].Contains("\t") ? "\t" : " {2,}", " - ");
                                            // Payee is the raw description cut to its first 18
                                            // characters and trimmed, not the memo with separators
                                            // replaced.
                                            dataRow["Payee"] = (parts[Headings[f]].Count() >= 18 ? parts[Headings[f]].Substring(0, 18) : parts[Headings[f]]).Trim();
                                            break;
                                        }
                                    case "Amount":
                                    case "Amount (Debit)":
                                    case "Amount (Credit)":
                                        {
                                            // NumberStyles.Any accepts signs, thousands separators
                                            // and currency symbols; an amount that fails to parse
                                            // becomes 0, so the line is later dropped.
                                            if (decimal.TryParse(parts[Headings[f]], NumberStyles.Any, CI, out dec))
                                            {
                                                // For the plain Amount heading the multiplier is 1,
                                                // so the file's sign is kept: positive amounts are
                                                // credits, negative ones debits.
                                                dataRow["Amount"] = decimal.Multiply(dec, Convert.ToInt32(new[] { "Amount", "Amount (Credit)" }.Contains(f) ? 1 : -1));
                                            }
                                            else
                                            {
                                                dataRow["Amount"] = 0;
                                                if (Errors.ContainsKey("Unable to parse amount"))
                                                {
                                                    Errors["Unable to parse amount"] += 1;
                                                }
                                                else
                                                {
                                                    Errors.Add("Unable to parse amount", 1);
                                                }
                                            }

                                            // Zero would be labelled DEBIT, but zero-amount rows
                                            // are not added to the table.
                                            dataRow["TRNTYPE"] = Conversions.ToDecimal(dataRow["Amount"]) > Decimal.Zero ? "CREDIT" : "DEBIT";
                                            break;
                                        }
                                    case "Balance":
                                        {
                                            // Only the first line whose balance parses, and only
                                            // when the dictionary was empty, sets the balance for
                                            // priCur; later balances are ignored.
                                            if (balances.Keys.Count == 0 && decimal.TryParse(parts[Headings[f]], NumberStyles.Any, CI, out dec))
                                            {
                                                balances.Add(priCur, Convert.ToDouble(dec));
                                            }
                                            break;
                                        }
                                    case "Type":
                                        {
                                            string strType = parts[Headings[f]];
                                            dataRow["TRNTYPE"] = strType.Equals("TRF") ? "XFER" : strType.Equals("DD") ? "DIRECTDEBIT" : Conversions.ToString(dataRow["TRNTYPE"]);
                                            dataRow["Payee"] = strType; // Important that this comes after payee
                                            break;
                                        }
                                }
                            }

                            // Every row goes to one account, taken from the file name or the
                            // defAccount argument.
                            dataRow["Account"] = defAccount;
                            // The count rises even for zero-amount lines that are not kept, so
                            // kept rows' sequence numbers can have gaps.
                            if (count.ContainsKey(Conversions.ToDate(dataRow["Date"])))
                            {
                                count[Conversions.ToDate(dataRow["Date"])] += 1;
                            }
                            else
                            {
                                count.Add(Conversions.ToDate(dataRow["Date"]), 1);
                            }

                            // Example: the second line dated 5 March 2023 gets FITID20230305002.
                            dataRow["FITID"] = "FITID" + Conversions.ToDate(dataRow["Date"]).ToString("yyyyMMdd") + count[Conversions.ToDate(dataRow["Date"])].ToString("D3");
                            if (decimal.Compare(Conversions.ToDecimal(dataRow["Amount"]), Decimal.Zero) != 0)
                            {
                                // Rows with a zero amount, including those whose amount failed to
                                // parse, are left out.
                                dataTable.Rows.Add(dataRow);
                            }
                        }
                        else if (Errors.ContainsKey("Unable to parse date"))
                        {
                            Errors["Unable to parse date"] += 1;
                        }
                        else
                        {
                            Errors.Add("Unable to parse date", 1);
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        Exception e = ex;
                        // Exceptions are grouped by message, e.g. an index error from a line with
                        // too few fields.
                        if (Errors.ContainsKey(e.Message))
                        {
                            Errors[e.Message] += 1;
                        }
                        else
                        {
                            Errors.Add(e.Message, 1);
                        }

                        ProjectData.ClearProjectError();
                    }
                }
            }


            if (Errors.Count > 0)
            {
                var errString = new StringBuilder();
                // Each reason is listed once with its count, e.g. Unable to parse date (2).
                Array.ForEach(Errors.Keys.ToArray(), x => errString.Append(x + " (" + Conversions.ToString(Errors[x]) + ")\r\n"));
                MessageBox.Show(errString.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                errString.Length = 0;
            }


            // Check records / set progress
            if (dataTable.Rows.Count == 0)
            {
                // No summary is built on this path, so LoadFile returns null.
                progress.Text = "ERROR: File does not contain any transactions that were successfully parsed.";
            }
            else
            {
                // Dates come from the table's second column and are sorted, so the first and last
                // give the date range in whatever order the file lists lines.
                var abc = dataTable.AsEnumerable().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
                // Within one date, FITID order follows the order the lines appeared in the file.
                dataTable.DefaultView.Sort = "Date, FITID ASC";
                // The five values are the account name twice, its type, the currency and the
                // opening balance.
                var act = accounts.NewRow();
                // A file with no balance column reads no balance, and the account starts at 0.
                act.ItemArray = new object[] { defAccount, defAccount, acType, priCur, balances.ContainsKey(priCur) ? balances[priCur] : 0 };
                accounts.Rows.Add(act);
                progress.Text = "Ready ...";
                // acType is reduced to CR for current accounts and CC otherwise; balances is the
                // same dictionary the caller passed in.
                result = new Dictionary<string, object>()
                {
                    {
                        "startDate",
                        abc.First()
                    },
                    {
                        "endDate",
                        abc.Last()
                    },
                    {
                        "acType",
                        acType.Contains("Current") ? "CR" : "CC"
                    },
                    {
                        "multiCurrency",
                        false
                    },
                    {
                        "accountNumber",
                        defAccount
                    },
                    {
                         "balances",
                         balances
                    },
                    {
                         "priCur",
                         priCur
                    }
                };
            }

            LoadFileRet = result;
            return LoadFileRet;
        }

        // Required function
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Tag carries the version string from args; the 140 by 35 size holds because AutoSize
            // is off.
            var tsib = new ToolStripButton();
            tsib.Text = "First Direct UK";
            tsib.DisplayStyle = ToolStripItemDisplayStyle.Text;
            tsib.Tag = Conversions.ToString(args["version"]);
            tsib.Size = new Size(140, 35);
            tsib.AutoSize = false;
            tsib.ForeColor = Color.Transparent;
            tsib.AutoToolTip = false;
            return tsib;
        }
    }
}
