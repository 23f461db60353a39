/*
 * Imports a Yorkshire Bank CSV statement into the caller's DataTable. It also returns the date
 * range and opening balance in a result dictionary. Each line is parsed with TextFieldParser.
 * Account ID and Currency Code lines set column defaults. Lines whose first field parses as
 * d/M/yyyy become transaction rows, built through a fixed field-index map. Failures are counted by
 * message rather than stopping the import, and are reported in one message box at the end.
 * GetButton supplies the toolbar entry that represents this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using Strings = Microsoft.VisualBasic.Strings;

namespace YorkshireBank
{
    public class YorkshireBank : IBasicInterface
    {
        /// <summary>
        /// Needs the keys table, filePath, currency, accounts, defAccount, progress and balances in
        /// args, and throws if any is missing or of the wrong type. Returns null when no
        /// transaction row was added.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var err = new Dictionary<string, int>();
            var df = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var conAccounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var tss = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];

            // Header definition
            var h = new Dictionary<string, int>()
            {
                { "Date", 0 },
                { "Amount",4 },
                { "Memo", 5 },
                { "Payee1", 7 },
                { "Payee", 9 },
                { "DRCR",3}
            };

            // Create lists
            var fitids = new Dictionary<DateTime, int>();
            DataRow r = null;
            string[] items = null;
            DateTime d = default;

            // Clear tables
            df.Rows.Clear();
            // Both caller-supplied tables are emptied first, so each import replaces earlier
            // content rather than appending to it.
            conAccounts.Rows.Clear();

            // Open CSV File
            using (var tp = new TextFieldParser(filePath) { HasFieldsEnclosedInQuotes = true, Delimiters = new[] { "," } })
            {
                // Each line is wrapped in its own try block, so one malformed line only adds to
                // err and the loop moves on to the next line.
                while (!tp.EndOfData)
                {
                    try
                    {
                        // Read fields
                        items = tp.ReadFields();

                        // Blank or single-field lines carry nothing usable and are skipped before
                        // any items[1] access.
                        if (items.Count() < 2)
                        {
                            continue;
                        }
                        else if (Operators.CompareString(items[0].Trim(), "Account ID", false) == 0)
                        {
                            // The account found here becomes the default for the Account column.
                            // Rows then fall back to it if their own value is not set.
                            defAccount = items[1].Trim();
                            df.Columns["Account"].DefaultValue = defAccount;
                            continue;
                        }
                        else if (Operators.CompareString(items[0], "Currency Code", false) == 0)
                        {
                            // The currency set here is also the key used later for the balances
                            // entry.
                            currency = items[1].Trim();
                            df.Columns["Currency"].DefaultValue = currency;
                            continue;
                        }
                        else if (DateTime.TryParseExact(items[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out d))
                        {
                            // Only lines starting with a d/M/yyyy date, such as 5/3/2021 in
                            // invariant culture, are treated as transactions. Every other line is
                            // silently ignored.
                            r = df.NewRow();
                            r["Date"] = d;
                            // The map sends Amount to field 4, Memo to 5, Payee1 to 7, Payee to 9
                            // and DRCR to 3. Amount is added before DRCR, and the DRCR case
                            // negates the Amount that is already stored.
                            foreach (var hs in h)
                            {
                                try
                                {
                                    // Date was already parsed into d and stored, so its raw text
                                    // is not copied again.
                                    if (Operators.CompareString(hs.Key, "Date", false) == 0)
                                    {
                                        continue;
                                    }

                                    switch (hs.Key)
                                    {
                                        case "Payee":
                                        case "Payee1":
                                            {
                                                // A non-empty field is prefixed to any payee already
                                                // stored. For example, field 7 "ABC" then field 9
                                                // "XYZ" gives "XYZ - ABC". An empty field keeps the
                                                // existing value, or null.
                                                r["Payee"] = !string.IsNullOrEmpty(items[hs.Value]) ? !Information.IsDBNull(RuntimeHelpers.GetObjectValue(r["Payee"])) ? items[hs.Value] + " - " + Conversions.ToString(r["Payee"]) : items[hs.Value] : (Information.IsDBNull(RuntimeHelpers.GetObjectValue(r["Payee"])) ? null : r["Payee"]);
                                                break;
                                            }

                                        case "DRCR":
                                            {
                                                // A trimmed value of "DR" marks a debit and flips
                                                // the sign, so 12.50 becomes -12.5. Any other value,
                                                // including blank, counts as CREDIT.
                                                r["TRNTYPE"] = Operators.CompareString(items[hs.Value].Trim(), "DR", false) == 0 ? "DEBIT" : "CREDIT";
                                                r["Amount"] = RuntimeHelpers.GetObjectValue(Operators.CompareString(items[hs.Value].Trim(), "DR", false) == 0 ? Conversions.ToDouble(r["Amount"]) * -1d : r["Amount"]);
                                                break;
                                            }

                                        default:
                                            {
                                                // Amount and Memo are stored as their raw strings,
                                                // and an empty field becomes null.
                                                r[hs.Key] = string.IsNullOrEmpty(items[hs.Value]) ? (object)null : items[hs.Value];
                                                break;
                                            }
                                    }
                                }
                                catch (Exception ex3)
                                {
                                    // A failing field is tallied by its exception message, and the
                                    // remaining fields of the same row are still filled.
                                    ProjectData.SetProjectError(ex3);
                                    var ex = ex3;
                                    if (err.ContainsKey(ex.Message))
                                    {
                                        Dictionary<string, int> withBlock = err;
                                        withBlock[ex.Message] = checked(withBlock[ex.Message] + 1);
                                    }
                                    else
                                    {
                                        err.Add(ex.Message, 1);
                                    }
                                    ProjectData.ClearProjectError();
                                }
                            }
                            r["Account"] = items[1].Trim();
                            // Field 2 can override the DEBIT/CREDIT type set from DRCR with a more
                            // specific transaction type.
                            r["TRNTYPE"] = Operators.CompareString(items[2].Trim(), "Direct Debit", false) == 0 ? "DIRECTDEBIT" : Operators.CompareString(items[2].Trim(), "Bank Giro Credit", false) == 0 ? "DIRECTDEP" : r["TRNTYPE"];
                            if (Information.IsNothing(r))
                            {
                                continue;
                            }

                            // Counts rows per date so that every row on the same day gets a
                            // distinct sequence number.
                            if (fitids.ContainsKey(d))
                            {
                                Dictionary<DateTime, int> withBlock1 = fitids;
                                Dictionary<DateTime, int> withBlock = withBlock1;
                                DateTime key = d;
                                withBlock[key] = checked(withBlock[key] + 1);
                            }
                            else
                            {
                                fitids.Add(d, 1);
                            }

                            // The third row on a given day gets "FITID", that day's yyyyMMdd, then
                            // "003". These IDs stay unique only within one file.
                            r["FITID"] = "FITID" + Strings.Format(d, "yyyyMMdd") + fitids[d].ToString("D3");
                            // A non-empty field 6 is treated as a cheque reference and overrides
                            // any earlier TRNTYPE.
                            if (!string.IsNullOrEmpty(items[6]))
                            {
                                r["TRNTYPE"] = "CHECK";
                                r["Reference"] = items[6].Trim();
                            }
                            // Only the first transaction row that gets this far supplies the
                            // balance, read from field 13 under the current Currency default.
                            // Because balances is the caller's dictionary, an entry already
                            // present skips this step.
                            if (balances.Count == 0)
                            {
                                balances.Add(Conversions.ToString(df.Columns["Currency"].DefaultValue), Convert.ToDouble(Conversions.ToDecimal(items[13].Trim())));
                            }
                            df.Rows.Add(r);
                        }
                        // The status text updates for every line read, including skipped ones, so
                        // the user sees progress through the file.
                        tss.Text = "Reading Yorkshire bank file .... Line:" + Conversions.ToString(tp.LineNumber);
                    }
                    catch (Exception ex5)
                    {
                        // An exception anywhere in the line's handling drops that row if it came
                        // before Rows.Add, and the message is counted the same way as field
                        // errors.
                        ProjectData.SetProjectError(ex5);
                        var ex = ex5;
                        if (err.ContainsKey(ex.Message))
                        {
                            Dictionary<string, int> withBlock = err;
                            withBlock[ex.Message] = checked(withBlock[ex.Message] + 1);
                        }
                        else
                        {
                            err.Add(ex.Message, 1);
                        }
                        ProjectData.ClearProjectError();
                    }
                }

                // No transactions
                if (df.Rows.Count == 0)
                {
                    // The status label shows the error here because the caller only gets null
                    // back.
                    tss.Text = "ERROR: File does not contain any transactions.";
                    return null;
                }
            }

            // Sort entries
            df.DefaultView.Sort = "Date, FITID ASC";
            DateTime endDate = default;
            DateTime startDate = default;
            // Dates are read from column position 1 of each row and sorted, so the first and last
            // entries give the statement's start and end dates.
            List<DateTime> dates = (from x in df.Rows.Cast<DataRow>()
                                    orderby Conversions.ToDate(x[1]) ascending
                                    select Conversions.ToDate(x[1])).ToList();
            startDate = dates.First();
            endDate = dates.Last();
            tss.Text = "Ready ...";
            // Each distinct error is listed once with its count, such as "Input string was not in
            // a correct format. (4)".
            if (err.Count > 0)
            {
                var emessage = new StringBuilder();
                Array.ForEach(err.Keys.ToArray(), x => emessage.Append(x + " (" + Conversions.ToString(err[x]) + ")\r\n"));
                MessageBox.Show(emessage.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                emessage.Length = 0;
            }

            var ret = new Dictionary<string, object>();

            // Basic Information (mandatory)
            ret.Add("startDate", startDate);
            ret.Add("endDate", endDate);
            // The remaining entries are fixed values, since this file format always describes a
            // single-currency account.
            ret.Add("acType", "CC");
            ret.Add("multiCurrency", false);
            ret.Add("accountNumber", null);
            // This is the same dictionary passed in through args, so the caller's object already
            // holds the added balance.
            ret.Add("balances", balances);
            return ret;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // AutoSize is off, so the button keeps its fixed 140 by 35 size. Its Tag carries the
            // version string passed in args.
            return new ToolStripButton
            {
                Text = "Yorkshire Bank (UK)",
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
