/*
 * Imports a semicolon-delimited bank statement CSV into the caller's DataTables, as one
 * implementation of IBasicInterface. LoadFile first picks the text encoding with
 * DetectFileEncoding, which reads the whole file as strict UTF-8 and falls back to code page 1250,
 * then walks the rows with a TextFieldParser. Rows with a parseable date become transactions,
 * while marker rows set the currency, account number and closing balance that later rows use, so
 * their order in the file matters. Per-line errors are counted instead of stopping the import, and
 * the method returns a summary dictionary, or null when no transaction was kept.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using System.Data;
using System.Globalization;

namespace MBank
{
    /// <summary>
    /// Contract between the host and an importer: LoadFile fills the passed tables from a file, and
    /// GetButton builds the toolbar entry that represents the importer.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }

    public class MBank : IBasicInterface
    {
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            // Each args key is read with the indexer, so a missing key throws before any parsing
            // starts.
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            Dictionary<string, int> columns = new Dictionary<string, int>
            {
                { "Date", 0},
                { "Description", 1},
                { "Amount", 2},
                { "Balance", 3}
            };

            // Counts rows per date so each transaction on the same day gets a distinct sequence
            // number in its FITID.
            Dictionary<DateTime, int> idCount = new Dictionary<DateTime, int>();

            string accType = "Current / Checking";
            DataRow r = null;
            Dictionary<string, int> errors = new Dictionary<string, int>();
            string[] fields = null;
            
            var cultureInfo = CultureInfo.CreateSpecificCulture("cs-CZ");
            DateTime tmpdate = DateTime.MinValue;
            Dictionary<string, object> result = null;

            // Clearing both tables makes every load replace earlier content; the balances
            // dictionary is not cleared here.
            table.Rows.Clear();
            accounts.Rows.Clear();
            DataTable payeeTable = (DataTable)args["payeeTable"];

            // The currency starts as CZK and is overwritten only if a currency marker row is found
            // before the transactions.
            currency = "CZK";
            string[] tmpAccount = new FileInfo(filePath).Name.Replace(".csv", string.Empty).Replace(".CSV", string.Empty).Split('-');
            if (tmpAccount.Count() == 3)
            {
                tmpAccount = new string[] { tmpAccount[1], tmpAccount[2] };
            }

            // The detector rewinds the stream, but the encoding string is all that is used from
            // it; the parser reopens the file by path.
            string detectedEncoding = DetectFileEncoding(File.OpenRead(filePath));
            var encoding = detectedEncoding.Equals("1250") ? Encoding.GetEncoding(1250) : Encoding.GetEncoding(detectedEncoding);
            using (TextFieldParser parser = new TextFieldParser(filePath, encoding) { HasFieldsEnclosedInQuotes = true, Delimiters = new[] { ";" } })
            {
                while (!parser.EndOfData)
                {
                    try
                    {
                        fields = parser.ReadFields();

                        //if line has required columns
                        if (fields.Count() > 9 && DateTime.TryParseExact(fields[1].Trim(), new[] { "dd-MM-yyyy", "d-MM-yyyy" }, null, DateTimeStyles.None, out tmpdate))
                        {
                            r = table.NewRow();
                            r["Date"] = tmpdate;
                            // When field 4 is non-empty it is the payee and the memo is field 2
                            // plus field 3; otherwise a field 3 longer than 18 characters is
                            // split, so a 30-character value gives the payee its first 19
                            // characters and the memo the remaining 11.
                            r["Memo"] = $"{((fields.Count() > 2) ? fields[2].Trim() : string.Empty)} {(fields.Count() > 4 && !string.IsNullOrEmpty(fields[4].Trim())? fields[3].Trim() : fields.Count() > 3 && fields[3].Trim().Length > 18? fields[3].Trim().Substring(19).Trim(): string.Empty)}".Replace("  ", " ");
                            r["Payee"] = (fields.Count() > 4 && !string.IsNullOrEmpty(fields[4].Trim()) ? fields[4].Trim() : fields.Count() > 3 && fields[3].Trim().Length > 18 ? fields[3].Trim().Substring(0, 19): string.Empty).Replace("  ", " ");
                            r["Reference"] = fields.Count() > 5 && !string.IsNullOrEmpty(fields[6].Trim()) ? fields[6].Trim() : fields.Count() > 6 && !string.IsNullOrEmpty(fields[7].Trim()) ? fields[7].Trim() : fields.Count() > 7 && !string.IsNullOrEmpty(fields[8].Trim()) ? fields[8].Trim() :string.Empty;

                            r["Account"] = defAccount;
                            r["Currency"] = currency;
                            // The amount is parsed with Czech culture rules, so a comma is the
                            // decimal separator; a value that fails to parse becomes zero and the
                            // row is dropped below.
                            r["Amount"] = double.TryParse(fields[9], NumberStyles.Any, cultureInfo, out double parsedAmount) ? new decimal(parsedAmount) : decimal.Zero;

                            r["TRNTYPE"] = Conversions.ToString(Conversions.ToDecimal(r["Amount"]) < 0.0m ? "DEBIT" : "CREDIT");
                            if (idCount.ContainsKey(tmpdate))
                            {
                                idCount[tmpdate] = idCount[tmpdate] + 1;
                            }
                            else
                            {
                                idCount.Add(tmpdate, 1);
                            }
                            // Example: the third row on one day gets FITID, that day as yyyyMMdd,
                            // then 003.
                            r["FITID"] = string.Format("FITID{0}{1}", tmpdate.ToString("yyyyMMdd"), idCount[tmpdate].ToString("D3"));

                            // Rows with a zero amount, parsed or defaulted, are never added.
                            if (Conversions.ToDecimal(r["Amount"]) != decimal.Zero)
                                table.Rows.Add(r);
                        }

                        else if (fields.Contains("#Mìna úètu:") || fields.Contains("#Měna účtu:"))
                        {
                            // The value sits on the row after the marker, so the parser is
                            // advanced once more here.
                            fields = parser.ReadFields();
                            currency = Conversions.ToString(fields[0].Trim());
                        }

                        else if (fields.Contains("#Èíslo úètu:") || fields.Contains("#Číslo účtu:"))
                        {
                            fields = parser.ReadFields();
                            // Keeps the part between the last hyphen and the first slash, so
                            // 12-3456/7890 becomes 3456.
                            defAccount = (fields[0].Split('-')).Last().Split('/').First();
                        }

                        //To add statement balance
                        else if (fields.Contains("#Koneèný zùstatek:") || fields.Contains("#Konečný zůstatek:"))
                        {
                            // The balance is the cell after the marker, stripped of the currency
                            // code and parsed like amounts; it is keyed by the current defAccount,
                            // so a second balance for the same key throws and is counted as an
                            // error.
                            balances.Add(defAccount, Convert.ToDouble(double.TryParse(fields[Array.IndexOf(fields, (fields.Contains("#Konečný zůstatek:") ? "#Konečný zůstatek:" : "#Koneèný zùstatek:")) + 1].Replace(currency, string.Empty).Trim(), NumberStyles.Any, cultureInfo, out double parsedBalance) ? new decimal(parsedBalance) : decimal.Zero));
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors are grouped by message with a count, so one malformed line does
                        // not end the import.
                        if (errors.ContainsKey(ex.Message))
                            errors[ex.Message] = errors[ex.Message] + 1;
                        else
                            errors.Add(ex.Message, 1);
                    }

                }
            }

              // With no kept rows the result stays null, the status label reports the failure and
              // any collected errors are shown once with their counts.
              if (table.Rows.Count == 0)
              {
                    progress.Text = "ERROR: File does not contain any transactions that were successfully parsed.";
                    {
                        if (errors.Count > 0)
                        {
                            StringBuilder builder = new StringBuilder();
                            Array.ForEach(errors.Keys.ToArray(), (string x) => builder.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                            MessageBox.Show(builder.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            builder.Length = 0;
                            errors.Clear();
                        }
                    }
             }
              else
              {
                    // Sorts the dates of all kept rows so the first and last give the statement
                    // period.
                    var coreDates = table.Rows.Cast<object>().Select((x) => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q).ToArray();

                    foreach (string key in balances.Keys)
                    {
                        // Each balance becomes an account row whose number is left-padded with
                        // asterisks to nine characters, e.g. 3456 becomes *****3456.
                        accounts.Rows.Add(key.PadLeft(9, '*'), key.PadLeft(9, '*'), accType, currency, balances[key]);
                    }

                    // The summary always reports a single-currency current account in the last
                    // currency read.
                    result = new Dictionary<string, object>
                    {
                        { "startDate", coreDates.First() },
                        { "endDate", coreDates.Last() },
                        { "acType", "CR" },
                        { "multiCurrency", false },
                        { "priCur", currency },
                        { "accountNumber",null }
                    };
              }

            return result;
        }

        /// <summary>
        /// The version from args is stored in Tag; the button has fixed size and shows only its
        /// text.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args) =>
            new ToolStripButton
            {
                Text = "MBank (CZ)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };

        /// <summary>
        /// Reads the whole stream as UTF-8 that throws on invalid bytes, with byte-order-mark
        /// detection enabled, so a BOM picks its own encoding and any decode failure returns the
        /// code page string 1250.
        /// </summary>
        public static string DetectFileEncoding(Stream fileStream)
        {
            var enc = Encoding.GetEncoding("utf-8", new EncoderExceptionFallback(), new DecoderExceptionFallback());
            using (var reader = new StreamReader(fileStream, enc, true, 1024))
            {
                try
                {
                    while (!reader.EndOfStream) reader.ReadLine();
                    // Returned only after every line decoded, so a single invalid byte anywhere
                    // selects the fallback.
                    return reader.CurrentEncoding.BodyName;
                }
                catch (Exception)
                {
                    // Failed to decode the file using the BOM/UT8. Assume it's local ANSI
                    return "1250";
                }
                finally
                {
                    // Runs on both paths so the stream is back at its start when the method
                    // returns.
                    fileStream.Seek(0, SeekOrigin.Begin);
                }
            }
        }

    }

}
