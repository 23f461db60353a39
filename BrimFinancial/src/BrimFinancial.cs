/*
 * Imports a Brim Financial credit card CSV export into a transaction table supplied by the caller,
 * then builds account rows with balances from the loaded amounts. LoadFile takes everything it
 * needs from an args dictionary and rejects paths not ending in .csv. It parses each line with
 * TextFieldParser and keeps only lines whose transaction date parses, then fills the accounts
 * table and returns the date range plus account metadata. Per-line failures are counted by message
 * and shown only when nothing loaded. GetButton builds the toolbar button for this importer, and
 * both methods form the IBasicInterface contract.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Forms;
using System.Drawing;
using System.Data;
using System.Globalization;
using System.Linq;

namespace BrimFinancial
{
   
    /// <summary>
    /// Holds no state, so each LoadFile call works only on the objects passed in through args.
    /// </summary>
    public class BrimFinancial : IBasicInterface
    {
        public BrimFinancial()
        {
        }
        /// <summary>
        /// A missing required key throws KeyNotFoundException and a wrongly typed value throws
        /// InvalidCastException before any file work. Returns null when the extension is rejected
        /// or when no transaction loads.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args) {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            if (args.ContainsKey("dateFormat")) { string dateFormat = Conversions.ToString(args["dateFormat"]); };
            Dictionary<string,int> fields = new Dictionary<string, int>();
            fields.Add("Date", 1);
            fields.Add("Amount", 3);
            // Counts rows already seen per transaction date, which gives each FITID on the same
            // date a distinct suffix.
            Dictionary<DateTime,int> seqDates = new Dictionary<DateTime, int>();
            DataRow row = null;
            string[] cols = null;
            // Maps each exception message to its occurrence count, so the same failure on many
            // lines becomes one entry.
            Dictionary<string, int> errors = new Dictionary<string, int>();

            DateTime dtTran = new DateTime();
            DateTime dtPosted = new DateTime();
            // Matching is exact under the invariant culture, so 3/7/2024 and 3/07/2024 both parse.
            // A header line or any line with other text in column 1 fails and is skipped without
            // an error.
            string[] dateFormats = new string[] { "M/d/yyyy", "M/dd/yyyy" };

            // Currently supporting CSV files only. Headers are:
            // No,Transaction Date,Posted Date,Description,Cardmember,Amount,Points,Category
            if (!filePath.Trim().ToLower().EndsWith(".csv")) {
                         MessageBox.Show(string.Format("The Brim Financial script currently suppports CSV files only. The expected header is:{0}{1}No,Transaction Date,Posted Date,Description,Cardmember,Amount,Points,Category", "\r\n", "\r\n"), "Unsupported file extension", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
             return null; };

            // CSV FILE - Easier to process
            table.Rows.Clear();
            // Clearing both tables first keeps rows from an earlier load out of this file's
            // results.
            accounts.Rows.Clear();
            // Quoted fields are honoured, so a description containing a comma stays in one column.
            using (Microsoft.VisualBasic.FileIO.TextFieldParser fs = new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.UTF8)){
                fs.HasFieldsEnclosedInQuotes = true;
                fs.Delimiters = new string[] { "," };
                while (!fs.EndOfData){
                    
                    // Exceptions are caught per line, such as an index past a short row or an
                    // unparsable amount, so the rest of the file still loads.
                    try {
                        cols = fs.ReadFields();
                        // Skip transactions for pending transactions
                        if (DateTime.TryParseExact(cols[1].Trim(), dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out dtTran)){
                             // The sequence restarts for each date. For example, the third row
                             // dated 3/7/2024 gets FITID20240307003. Past 999 the D3 format simply
                             // widens to four digits.
                             if (seqDates.ContainsKey(dtTran)) { 
                                          seqDates[dtTran] = 
                                            checked(seqDates[dtTran] + 1);
                             }else{ 
                                 seqDates.Add(dtTran, 1); 
                             };

                            row = table.NewRow();
                            row["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(dtTran, "yyyyMMdd"), seqDates[dtTran]);
                            row["Date"] = dtTran;
                            row["Account"] = defAccount;
                            row["Currency"] = currency;
                            // Falls back to the transaction date when column 2 is empty or matches
                            // neither format.
                            row["valueDate"] = DateTime.TryParseExact(cols[2].Trim(), dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out dtPosted) ? dtPosted : dtTran;
                            // The file's sign is flipped, so a positive charge in the file becomes
                            // a negative (DEBIT) amount here. Parsing uses the invariant culture,
                            // so the decimal separator is always a dot.
                            row["Amount"] = decimal.Multiply(decimal.Parse(cols[5].Trim(), CultureInfo.InvariantCulture), decimal.MinusOne);
                            // Zero is not greater than zero, so a zero amount is typed DEBIT.
                            row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0M ? "CREDIT" : "DEBIT";
                            // For the description "COFFEE #12" and cardmember "CARDHOLDER", the
                            // memo is "COFFEE #12  - CARDHOLDER", with two spaces. With an empty
                            // cardmember, the trailing space is trimmed away.
                            row["Memo"] = string.Format("{0} {1}", cols[3].Trim(), !string.IsNullOrEmpty(cols[4].Trim()) ? string.Format(" - {0}", cols[4].Trim()) : string.Empty).Trim();
                            // Only debits get a payee, taken as the text before the first '#'. For
                            // example, "COFFEE #12" gives "COFFEE " with its space kept.
                            if (Conversions.ToDecimal(row["Amount"]) < 0M){ row["Payee"] = cols[3].Trim().Split('#').FirstOrDefault(); }
                            if (!string.IsNullOrEmpty(cols[7].Trim())) { row["Reference"] = cols[7].Trim(); };
                             table.Rows.Add(row);
                        };
                    }catch (Exception ex){
                        // Sets and then clears the Visual Basic Err state around the per-line
                        // bookkeeping.
                        ProjectData.SetProjectError(ex);
                        if (errors.ContainsKey(ex.Message)){
                            errors[ex.Message] = checked(errors[ex.Message] + 1);
                        }else{ 
                            errors.Add(ex.Message, 1);
                        };
                        ProjectData.ClearProjectError();
                    }
                }
            }     
            // Collected errors are reported only on this zero-row path. If any row loaded, they
            // are dropped.
            if (table.Rows.Count == 0){
                progress.Text = "ERROR: File does not contain any transactions.";
                if(errors.Count > 0){
                    var sb = new System.Text.StringBuilder();
                    // Each line reads as "message (count)".
                    Array.ForEach<string>(errors.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                    MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    sb.Length = 0;
                }
            }else{
         // Changes only the order seen through DefaultView. table.Rows keeps insertion order.
         table.DefaultView.Sort = "Date, FITID ASC";
                 // Split between CURRENCIES
                 string[] cardNames = table.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["Account"])).Distinct().ToArray();
                 List<string> cardCurrencies = null;
                 DataRow accountRow = null;
                foreach (string cardName in cardNames)
                 {
                cardCurrencies = table.Rows.Cast<object>().Where(x => Conversions.ToString(((DataRow)x)["Account"]).Equals(cardName)).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).Distinct().ToList();
                         foreach(var accountCurrency in cardCurrencies){ 
                             accountRow = accounts.NewRow();
                             // The accounts table must have exactly these five columns in this
                             // order: two name columns, the type, the currency and the summed
                             // balance.
                             accountRow.ItemArray = new object[5]
                             {
                              cardName,
                              cardName,
                              "Credit Card",
                              accountCurrency,
                              table.Rows.Cast<object>().Where(x => Conversions.ToString(((DataRow)x)["Account"]).Equals(cardName) &&  Conversions.ToString(((DataRow)x)["Currency"]) == accountCurrency).Select(x => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum()
                             };
                            accounts.Rows.Add(accountRow);
                         }
                 }
                    // Reads column index 1 of each row as the date. Sorting makes First and Last
                    // the earliest and latest dates, and the else branch guarantees at least one
                    // row.
                    List<DateTime> transactionDates = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
                     progress.Text = "Ready ...";
                     // The balances dictionary is returned exactly as it was received. Only the
                     // accounts table carries the computed sums.
                     return new Dictionary<string, object>(){
                   {
                     "startDate",
                     transactionDates.First()
                   },
                   {
                     "endDate",
                     transactionDates.Last()
                   },
                   {
                     "acType",
                     "CC"
                   },
                {
                     "multiCurrency",
                     false
                   },
               {
                     "accountNumber",
                     null
                   },
                   {
                     "balances",
                     balances
                   }
                 };
                
            };
            // Reached only when the table is empty after parsing.
            return null;
        }

        /// <summary>
        /// The Tag carries the version string from args. AutoSize is off, so the button keeps its
        /// fixed 140 by 35 size.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton() {
                Text = "Brim Financial",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
    /// <summary>
    /// The host calls both members through this contract, and each takes its inputs from a
    /// string-keyed args dictionary.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
