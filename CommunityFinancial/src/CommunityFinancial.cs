/*
 * Reads a comma-delimited bank export into the caller's transaction table and account table, then
 * returns the date range and currency summary of what it loaded. All inputs arrive in a
 * string-keyed dictionary, and both tables are emptied before parsing. A row is kept only when its
 * second field parses as a date. Exceptions on a row are tallied by message and shown together in
 * one message box after the whole file is read. GetButton builds the toolbar entry that carries
 * the version string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Data;
using System.Windows.Forms;
using System.Globalization;
using System.Text;
using Microsoft.VisualBasic.FileIO;
using System.Drawing;

namespace CommunityFinancial
{
    public interface IBasicInterface
    {
        /// <summary>
        /// Implementations index args by key, so a missing key or a value of the wrong type fails
        /// at the lookup or cast.
        /// </summary>
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }

    public class CommunityFinancial : IBasicInterface
    {
        /// <summary>
        /// Needs the keys table, filePath, currency, accounts, defAccount, progress, payeeTable and
        /// dateFormat; all are read before either table is cleared. Returns null when no
        /// transaction row was loaded.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            // Counts rows per posting date in file order; the count becomes the sequence number
            // inside each FITID.
            Dictionary<DateTime, int> dateDict = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            string dateFormat = Conversions.ToString(args["dateFormat"]);

            table.Rows.Clear();
            accounts.Rows.Clear();
            string[] fields = null;
            DataRow dr = null;
            DateTime dtPosted = DateTime.MinValue;
            Dictionary<string, int> errors = new Dictionary<string, int>();

            // regional culture for the file being parsed
            CultureInfo fileRC = CultureInfo.CreateSpecificCulture("en-US");
            // Set to -1 when the debit column (field 4) is filled and to 1 otherwise; it fixes
            // both the sign of the amount and TRNTYPE.
            int trnAmtMul = 1;
            // Maps each account to the first balance read for it; only these accounts are written
            // to the accounts table.
            Dictionary<string, double> accts = new Dictionary<string, double>();
            // Rows with an empty field 0 take defAccount. Currency is never set per row, so every
            // row takes the currency argument.
            table.Columns["Account"].DefaultValue = defAccount;
            table.Columns["Currency"].DefaultValue = currency;
            
            using (var parser = new TextFieldParser(filePath, Encoding.Default))
            {
                // Quoted fields let a memo or an amount such as "1,234.56" contain commas.
                parser.HasFieldsEnclosedInQuotes = true;
                parser.SetDelimiters(",");

                while (!parser.EndOfData)
                {
                    try
                    {
                        fields = parser.ReadFields();
                        // Field layout used below: 0 account, 1 date, 2 reference, 3 memo, 4
                        // debit, 5 credit, 7 balance. A header row, or any row whose date fails
                        // the formats, is skipped without an error.
                        if (DateTime.TryParseExact(fields[1].Trim(), (dateFormat == "Default") ? new string[] { "M/dd/yyyy", "M/d/yyyy" }
                            : new string[] { dateFormat }, CultureInfo.InvariantCulture, DateTimeStyles.None, out dtPosted))
                        {
                            // Because multiple transactions could occur on the same day, try 
                            // to build an FITID string that could be used to handle several
                            // transactions each day. The "dateDict" Dictionary keeps
                            // track of the number of transactions by date and is part of the 
                            // code that builds the trn FITID
                            if (dateDict.ContainsKey(dtPosted))
                            {
                                dateDict[dtPosted]++;
                            }
                            else
                            {
                                dateDict.Add(dtPosted, 1);
                            }

                            trnAmtMul = (!string.IsNullOrEmpty(fields[4].Trim())) ? -1 : 1;

                            dr = table.NewRow();
                            dr["Date"] = dtPosted;
                            if (!string.IsNullOrWhiteSpace(fields[0].Trim()))
                            {
                                dr["Account"] = fields[0].Trim();
                            }
                            
                            // The third row on a day gets the yyyyMMdd date followed by "003". IDs
                            // depend on file order, and past 999 rows in a day the number grows to
                            // four digits.
                            dr["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(dtPosted, "yyyyMMdd"), dateDict[dtPosted]);
                            // Takes the debit column if it is non-empty, else the credit column,
                            // parsed with en-US currency rules. A debit of "12.50" becomes -12.5.
                            dr["Amount"] = Double.Parse(fields[(string.IsNullOrEmpty(fields[4].Trim()) ? 5 : 4)].Trim(), NumberStyles.Currency, fileRC) * trnAmtMul;
                            dr["TRNTYPE"] = (trnAmtMul < 0) ? "DEBIT" : "CREDIT";
                            dr["Memo"] = fields[3].Trim();

                            if (!string.IsNullOrWhiteSpace(fields[2].Trim()))
                            {
                                dr["Reference"] = fields[2].Trim();
                            }

                            // The row is added before the balance is parsed, so a bad balance is
                            // counted as an error but the transaction stays in the table.
                            table.Rows.Add(dr);
                            
                            // Only the first column 7 balance of each account is kept. Rows with
                            // fewer than eight fields add nothing here.
                            if (fields.Length >= 8 && !String.IsNullOrEmpty(fields[7].Trim()) && !accts.ContainsKey((string)dr["Account"]))
                                accts.Add((string)dr["Account"], Double.Parse(fields[7].Trim(), NumberStyles.Currency, fileRC));
                        }
                        
                    }
                    catch (Exception ex)
                    {
                        // A short row (index out of range) and a bad number (format error) both
                        // land here; identical messages share one counter.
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

            if (table.Rows.Count == 0)
            {
                // Callers must handle the null return; the status label carries the reason.
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            
            try
            {
                foreach (string accnum in accts.Keys)
                {
                    DataRow accrow = accounts.NewRow();
                    // Values are positional, so the accounts table's column order must match this
                    // array. The first failure ends the loop, and later accounts are not added.
                    accrow.ItemArray = new object[] { accnum, accnum, "Current / Checking", currency, accts[accnum], 1 };
                    accounts.Rows.Add(accrow);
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

            // Only the view is sorted; Rows keep file order. Within a date, the zero-padded FITID
            // sorts in sequence.
            table.DefaultView.Sort = "Date, FITID ASC";
            progress.Text = "Ready ...";

            // Show errors
            if (errors.Count > 0)
            {
                StringBuilder message = new StringBuilder();
                // Each distinct message is followed by its count in parentheses, one message per
                // line.
                Array.ForEach(errors.Keys.ToArray(), x => message.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                MessageBox.Show(message.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Error);
                message.Length = 0;
            }
            
            // Holds every posting date sorted ascending, read from ordinal 1, so Date must stay
            // the second column. First and Last give the range.
            var minDate = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
            // The summary reports multiple currencies when more than one distinct non-null
            // Currency value is present.
            var currencies = table.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList().Distinct().ToArray();

            return new Dictionary<string, object>
            {
                { "startDate", minDate.First() },
                { "endDate", minDate.Last() },
                { "acType", "CR" },
                { "multiCurrency", currencies.Count() > 1 },
                { "priCur", currency },
                { "accountNumber" , null }
            };

        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Requires the "version" key, which is stored in Tag. The fixed 140 by 35 size holds
            // because AutoSize is off.
            return new ToolStripButton()
            {
                Text = "Community Fin.Svcs Bank (US)",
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
