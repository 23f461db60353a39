using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.IO;
using System.Globalization;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Text.RegularExpressions;
using System.Drawing;

namespace ING_BE
{
    public class ING_BE : IBasicInterface
    {
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Load the arguments to local variables
            DataTable ofxTable = (DataTable)args["table"];
            // The keys filePath, currency, defAccount, progress, balances, table, accounts and
            // payeeTable must all be present; a missing key throws before any table is touched.
            string filePath = Conversions.ToString(args["filePath"]);
            string priCur = Conversions.ToString(args["currency"]);
            DataTable accountsTable = (DataTable)args["accounts"];
            string defaultAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // Column indices
            Dictionary<string, int> cols = new Dictionary<string, int>();
            cols.Add("Date", 0);
            cols.Add("Description", 1);
            cols.Add("Amount", 2);
            cols.Add("Balance", 3);

            // Starting balances table
            Dictionary<DateTime, int> balDays = new Dictionary<DateTime, int>();

            // Constant values
            string acType = "Current / Checking";

            // Objects to hold temporary data
            DataRow tranRow = null;
            Dictionary<string, int> errors = new Dictionary<string, int>();
            Dictionary<string, object> returnObject;
            string[] parts = null;
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("fr-BE");

            // First clear out the tables
            ofxTable.Rows.Clear();
            accountsTable.Rows.Clear();
            var payeeTable = (DataTable)args["payeeTable"];

            // The currency passed in is always replaced with EUR, so priCur in the result is EUR
            // whatever the caller sent.
            priCur = "EUR";

            // ING files are in format ING-[COUNTRY]-YYMM.CSV
            // We need to strip out the country code if it's included
            string[] fileParts = new FileInfo(filePath).Name.Replace(".csv", string.Empty).Replace(".CSV", string.Empty).Split('-');
            
            // A name like ING-BE-2401 splits into three parts and keeps the last two; any other
            // part count is left unchanged.
            if (fileParts.Count() == 3)
            {
                fileParts = new[] {fileParts[1], fileParts[2]};
            }

            // Get the encoding from the file. If it isn't
            // valid UTF-8, we fall back to Windows 1250.
            // Otherwise we just want to read it w/ the encoding
            var encoding = DetectFileEncoding(File.OpenRead(filePath));
            // Holds the memo segments of the current row; reassigned for every parsed row.
            var cc = new string[] { };

            // Parse the CSV file using the Visual Basic parser
            using (var tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, encoding.Equals("1250") ? Encoding.GetEncoding(1250) : Encoding.GetEncoding(encoding)))
            {
                // Quoted fields may contain semicolons, so quote handling must be on before the
                // delimiter is used.
                tfp.HasFieldsEnclosedInQuotes = true;
                tfp.Delimiters = new string[] { ";" };

                while (!tfp.EndOfData)
                {
                    try
                    {
                        // Read the fields for a row
                        parts = tfp.ReadFields();

                        // Only use rows that have the enough entries
                        // and that the date is a valid date
                        var transactionDate = new DateTime();
                        // Rows need at least ten fields because indexes up to 9 are read; header
                        // and summary lines fail the date parse and are skipped without error.
                        if (parts.Count() > 9 && DateTime.TryParseExact(parts[4].Trim(), new[] { "dd/MM/yyyy", "d/MM/yyyy" }, 
                             CultureInfo.InvariantCulture, DateTimeStyles.None, out transactionDate) == true)
                        {
                            // Create a new row
                            tranRow = ofxTable.NewRow();

                            // Fill in the new row
                            tranRow["Date"] = transactionDate;
                            tranRow["Account"] = parts[0].Trim();
                            tranRow["Currency"] = parts[7].Trim();
                            // An unparsable amount becomes 0, and such rows are dropped below
                            // rather than raising an error.
                            tranRow["Amount"] = double.TryParse(parts[6], NumberStyles.Any, cultureInfo, out var doubleValue) ? new decimal(doubleValue) : 0m;

                            // We have to try to parse details...
                            // First build the string
                            if (Conversions.ToDecimal(tranRow["Amount"]) > 0)
                            {
                                // INCOME
                                // First build the memo
                                cc = Regex.Split(parts[9].Trim(), @"\s{2,}");
                                // Runs of two or more spaces separate detail segments; joining
                                // with one space gives a readable memo.
                                tranRow["Memo"] = string.Join(" ", cc);

                                // Payee is what appears in the details block
                                tranRow["Payee"] = parts[8].Trim();
                                // Income rows always get an empty reference; only expense rows
                                // look for one.
                                tranRow["Reference"] = "";
                            }
                            else
                            {
                                // EXPENSE
                                // First build the memo
                                cc = Regex.Split(parts[8].Trim(), @"\s{2,}");
                                tranRow["Memo"]  = string.Join(" ", cc);
                                
                                // The second segment holds the payee; when it has more than two
                                // dash-separated pieces, the third piece is used.
                                if (cc.Count() >= 2)
                                {
                                    tranRow["Payee"] = cc[1].Contains("-") && cc[1].Split('-').Count() > 2 ? cc[1].Split('-')[2].Trim() : cc[1].Trim();
                                }

                                // Check the number of sections
                                if (cc.Count() >= 3 && cc.Last().Contains("Reference"))
                                {
                                    // The memo contains a reference!!!!
                                    tranRow["Reference"] = cc.Last().Split(':').Last();
                                }
                            }

                            // TRNTYPE helps determine the transaction type
                            tranRow["TRNTYPE"] = Conversions.ToDecimal(tranRow["Amount"]) < 0 ? "DEBIT" : "CREDIT";

                            // Apparently FITID needs to be unique, so we'll set it to
                            // the transaction date plus the sequence number
                            tranRow["FITID"] = string.Format("ID{0}{1}", transactionDate.ToString("yyyyMMdd"),
                                 Conversions.ToInteger(parts[3]).ToString("D5"));

                            // Finally, we need to skip the rows
                            // w/ an amount of 0
                            if (Conversions.ToDecimal(tranRow["Amount"]) != 0)
                            {
                                // Rows that throw anywhere above, such as a non-numeric sequence
                                // number in field 3, never reach this add and are counted in
                                // errors instead.
                                ofxTable.Rows.Add(tranRow);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Just ignore the errors, we don't
                        // want hinky transactions anyway
                        var msg = ex.Message;

                        // Add the error to the list
                        if (errors.ContainsKey(msg))
                        {
                            // Identical messages are grouped with a count so the dialog lists each
                            // failure once.
                            errors[msg]++;
                        }
                        else
                        {
                            errors.Add(msg, 1);
                        }
                    }
                }
            }

            // First check if we actually had any transactions, otherwise
            // throw a message and return null
            if (ofxTable.Rows.Count == 0)
            {
                // Reached when every row was skipped or failed; the caller gets null instead of a
                // result.
                progress.Text = "ERROR: File does not contain any transactions that were successfully parsed.";

                // Check if we have any errors
                if (errors.Count > 0)
                {
                    StringBuilder errorMsg = new StringBuilder();
                    Array.ForEach(errors.Keys.ToArray(), x => errorMsg.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));

                    MessageBox.Show(errorMsg.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                    // Clear both errors and the string builder
                    errorMsg.Length = 0;
                    // The dictionary is cleared after being shown because it is local and the
                    // method is about to return.
                    errors.Clear();
                }

                returnObject = null;
            }
            else
            {
                // Get all dates in the table and sort them to create the balances
                // table
                DateTime[] transactionDates = ofxTable.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToArray();

                // Now we have to check if the file contains multiple accounts and/or currencies

                // Get all unique account / currency combinations
                accCur[] accCurs = ofxTable.Rows.Cast<object>().Select(x => new accCur() { account = Conversions.ToString(((DataRow)x)["Account"]), currency = Conversions.ToString(((DataRow)x)["Currency"]) }).Distinct().ToArray();

                // Add each account to the account list
                foreach (var accCur in accCurs)
                {
                    var account = accCur.account;
                    var currency = accCur.currency;
                    DataRow ar;

                    ar = accountsTable.NewRow();

                    // The account number is left-padded with asterisks to nine characters, for
                    // example 12345 becomes ****12345; the last value is the sum of that pair's
                    // amounts.
                    ar.ItemArray = new object[]
                    {
                        account.PadLeft(9,'*'),
                        account.PadLeft(9,'*'),
                        acType,
                        currency,
                        ofxTable.Rows.Cast<object>().Where(x => ((DataRow)x)["Account"].Equals(account) && ((DataRow)x)["Currency"].Equals(currency)).Sum(x => Conversions.ToDecimal(((DataRow)x)["Amount"]))
                    };

                    accountsTable.Rows.Add(ar);
                }

                returnObject = new Dictionary<string, object>() {
                    { "startDate", transactionDates.First() },
                    { "endDate", transactionDates.Last() },
                    { "acType", "CR" },
                    { "multiCurrency", accCurs.Select(x => x.currency).DefaultIfEmpty(priCur).ToArray().Distinct().Count() > 1 },
                    { "priCur", priCur},
                    { "accountNumber", null }
                };

            }

            return returnObject;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "ING (BE)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Returns the encoding body name when the whole stream decodes as UTF-8 or has a BOM,
        /// otherwise the string 1250 that the caller maps to Windows-1250.
        /// </summary>
        public string DetectFileEncoding(Stream fileStream)
        {
            // Exception fallbacks make any invalid byte sequence throw, which is how non-UTF-8
            // files are detected.
            Encoding utf8WithoutBom = Encoding.GetEncoding("utf-8", new EncoderExceptionFallback(), new DecoderExceptionFallback());

            using (StreamReader reader = new StreamReader(fileStream, utf8WithoutBom, true, 1024))
            {
                try {
                    // The entire file is read because an invalid byte can appear on any line.
                    while (!reader.EndOfStream)
                    {
                        var line = reader.ReadLine();
                    }
                    // CurrentEncoding reflects a detected BOM, so UTF-16 files return their own
                    // name.
                    return reader.CurrentEncoding.BodyName;
                }
                catch(Exception ex)
                {
                    return "1250";
                }
                finally
                {
                    // The stream is rewound before the reader disposes it, and the result does not
                    // depend on its position.
                    fileStream.Seek(0, SeekOrigin.Begin);
                }
            }
        }

        /// <summary>
        /// Key used to find each distinct account and currency pair.
        /// </summary>
        private struct accCur {
            public string account, currency;
        }
    }
}
