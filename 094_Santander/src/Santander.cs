using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
namespace Santander
{
    public class Santander : IBasicInterface
    {
        public Santander()
        {
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Santander Corporate (UK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable dataTable = (DataTable)args["table"];
            string text = Conversions.ToString(args["filePath"]);
            string text2 = Conversions.ToString(args["currency"]);
            DataTable dataTable2 = (DataTable)args["accounts"];
            string text3 = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<DateTime, int> dictionary2 = new Dictionary<DateTime, int>();
            DataTable dataTable3 = (DataTable)args["payeeTable"];
            dataTable.Rows.Clear();
            dataTable2.Rows.Clear();
            string[] array = null;
            DataRow dataRow = null;
            DateTime minValue = DateTime.MinValue;
            Dictionary<string, int> dictionary3 = new Dictionary<string, int>();
            string text4 = "1234567890";
            string text5 = "GBP";
            List<string> list = new List<string>();
            decimal num = -9999999999M;
            // Only the file extension is checked, case-insensitively; the content is not validated
            // here.
            if (!text.ToLower().EndsWith("csv"))
            {
                MessageBox.Show("Santander Corporate script only supports CSV files.", "Unsupported file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return null;
            }
            string delimiter = DetectDelimiter(text);
            // Quoted fields are honoured so commas inside narratives do not split columns.
            TextFieldParser textFieldParser = new TextFieldParser(text, Encoding.GetEncoding(1252));
            textFieldParser.HasFieldsEnclosedInQuotes = true;
            textFieldParser.Delimiters = new string[] { delimiter };
            TextFieldParser textFieldParser2 = textFieldParser;
            try
            {
                decimal num2 = default(decimal);
                string text6 = null;
                string[] array2 = new string[] { "Date", "Narrative", "Transaction Type", "Debit", "Credit", "Current Balance" };
                while (!textFieldParser2.EndOfData)
                {
                    array = textFieldParser2.ReadFields();
                    if (DateTime.TryParseExact(array[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out minValue) || DateTime.TryParseExact(array[0].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out minValue))
                    {
                        try
                        {
                            checked
                            {
                                // Counts rows per date before any field is parsed, so a row that
                                // later throws still uses up its sequence number and the FITIDs
                                // after it on that date shift up by one.
                                if (dictionary2.ContainsKey(minValue))
                                {
                                    dictionary2[minValue] = dictionary2[minValue] + 1;
                                }
                                else
                                {
                                    dictionary2.Add(minValue, 1);
                                }
                                // A non-empty Credit column (index 4) makes the row a CREDIT,
                                // otherwise DEBIT; the type checks below override this for known
                                // narrative codes, and a later match wins over an earlier one.
                                text6 = ((!string.IsNullOrEmpty(array[4].Trim())) ? "CREDIT" : "DEBIT");
                                dataRow = dataTable.NewRow();
                                dataRow["Memo"] = ((!string.IsNullOrEmpty(array[1].Trim())) ? array[1].Trim() : null);
                                try
                                {
                                    string text7 = array[2];
                                    char[] array3 = array[2].ToCharArray().Where(x => x == '-').Select(x => x).ToArray();
                                    // With exactly two hyphens the type text looks like "code - X
                                    // - Y", so the middle part is taken as payee; otherwise
                                    // whatever follows the first "- " is used.
                                    Match match = Regex.Match(text7, ((array3.Count() == 2) ? " - (.*?) - " : "- (.*?)"), RegexOptions.IgnoreCase);
                                    dataRow["Payee"] = (string.IsNullOrEmpty(match.Groups[1].Value) ? array[2].Trim() : match.Groups[1].Value);
                                    // Keeps only the text after the last hyphen so payees with
                                    // embedded dashes become their final segment.
                                    if (Conversions.ToString(dataRow["Payee"]).Contains("-"))
                                    {
                                        dataRow["Payee"] = Conversions.ToString(dataRow["Payee"]).Split('-').Last().Trim();
                                    }
                                    // For bank transfer debits the narrative is split around
                                    // "REFERENCE": the part before it becomes the memo, the part
                                    // after it the reference, and the payee is taken from after
                                    // "PAYMENT TO" or "TRANSFER TO" in the memo.
                                    if (array[2].Equals("962 - BANK TRANSFER - DEBIT") && array[1].Contains("REFERENCE") && (array[1].Contains("PAYMENT TO") || array[1].Contains("TRANSFER TO ")))
                                    {
                                        dataRow["Reference"] = Regex.Split(array[1], "(REFERENCE)").Last().Trim();
                                        dataRow["Memo"] = Regex.Split(array[1], "(REFERENCE)").First().Trim();
                                        dataRow["Payee"] = Regex.Split(Conversions.ToString(dataRow["Memo"]), array[1].Contains("PAYMENT TO") ? "(PAYMENT TO)" : "(TRANSFER TO)").Last().Trim();
                                        if (!(Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow["Payee"])) || list.Contains(Conversions.ToString(dataRow["Payee"]))))
                                        {
                                            list.Add(Conversions.ToString(dataRow["Payee"]));
                                        }
                                    }
                                    else if (new string[] { "966 - DIRECT DEBIT", "595 - ATM DEBIT", "878 - STANDING ORDER - DEBIT" }.Contains(array[2].Trim()) && array[1].Contains("PAYMENT TO"))
                                    {
                                        // Takes the payee between "PAYMENT TO" and "REF", and when
                                        // that is blank falls back to the text up to the first
                                        // comma.
                                        match = Regex.Match(array[1], "PAYMENT TO(.*?)REF");
                                        if (string.IsNullOrEmpty(match.Groups[1].Value.Trim()))
                                        {
                                            match = Regex.Match(array[1], "PAYMENT TO(.*?)\\,");
                                        }
                                        // A "*" in the captured text separates the reference
                                        // (before it) from the payee (after the last one).
                                        dataRow["Payee"] = (match.Groups[1].Value.Contains("*") ? match.Groups[1].Value.Split('*').Last() : match.Groups[1].Value).Trim();
                                        if (match.Groups[1].Value.Contains("*"))
                                        {
                                            dataRow["Reference"] = match.Groups[1].Value.Split('*').First();
                                        }
                                        // ATM debits are never added to the new payee list.
                                        if (!(array[2].Equals("595 - ATM DEBIT") || Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow["Payee"])) || list.Contains(Conversions.ToString(dataRow["Payee"]))))
                                        {
                                            list.Add(Conversions.ToString(dataRow["Payee"]));
                                        }
                                        match = Regex.Match(array[1], "REF(.*?)\\,");
                                        if (!string.IsNullOrEmpty(match.Groups[1].Value.Trim()))
                                        {
                                            // "REF" also matches the start of "REFERENCE";
                                            // removing "ERENCE" keeps only the value after the
                                            // word.
                                            dataRow["Reference"] = match.Groups[1].Value.Replace("ERENCE", string.Empty).Trim();
                                        }
                                    }
                                    else
                                    {
                                        match = Regex.Match(array[1], "REF\\.(.*?)FROM");
                                        dataRow["Reference"] = match.Groups[1].Value;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Payee and reference parsing failures are ignored so the row
                                    // is still added with the fields set so far.
                                    ProjectData.SetProjectError(ex);
                                    ProjectData.ClearProjectError();
                                }
                                if (new string[] { "962 - BANK TRANSFER - DEBIT", "923 - BANK TRANSFER - CREDIT" }.Contains(array[2].Trim()))
                                {
                                    text6 = "XFER";
                                }
                                if (array[2].Equals("966 - DIRECT DEBIT"))
                                {
                                    text6 = "DIRECTDEBIT";
                                }
                                if (array[2].Equals("878 - STANDING ORDER - DEBIT"))
                                {
                                    text6 = "REPEATPMT";
                                }
                                if (array[2].Trim().Equals("964 - CHARGES - DEBIT"))
                                {
                                    text6 = "FEE";
                                }
                                if (array[2].Trim().Equals("924 - CHARGES - CREDIT") && array[1].Trim().StartsWith("INTEREST PAID"))
                                {
                                    text6 = "INT";
                                }
                                if (array[2].Equals("595 - ATM DEBIT") && array[1].StartsWith("CARD PAYMENT"))
                                {
                                    text6 = "POS";
                                }
                                if (array[2].Equals("595 - ATM DEBIT") && array[1].StartsWith("CASH WITHDRAWAL"))
                                {
                                    text6 = "ATM";
                                }
                                // The currency code is stripped before parsing, so the amount must
                                // use the currency from the header line. The en-GB culture with
                                // NumberStyles.Any accepts thousands separators and a currency
                                // symbol.
                                num2 = decimal.Parse((string.IsNullOrEmpty(array[4].Trim()) ? array[3].Trim() : array[4].Trim()).Replace(text5, string.Empty), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
                                dataRow["Date"] = minValue;
                                // FITID is "FITID" + yyyyMMdd + the per-date counter padded to
                                // three digits, so the third row dated 5/3/2024 gets
                                // "FITID20240305003". The counter follows file order, so the same
                                // file always yields the same ids; a date with more than 999 rows
                                // gives a wider suffix.
                                dataRow["FITID"] = "FITID" + Strings.Format(minValue, "yyyyMMdd") + dictionary2[minValue].ToString("D3");
                                dataRow["TRNTYPE"] = text6;
                                // A row with an empty Credit column is treated as a debit and made
                                // negative; a row with both columns filled takes only the credit.
                                dataRow["Amount"] = decimal.Multiply(num2, string.IsNullOrEmpty(array[4].Trim()) ? (-1) : 1);
                                dataRow["Currency"] = text5;
                                dataRow["Account"] = text4;
                                if (array[2].Contains("PROVISIONAL"))
                                {
                                    dataRow["cb"] = true;
                                }
                                // For TRANSCASH rows whose memo starts with "TC" the last
                                // character of the memo is removed; an empty memo throws here and
                                // is skipped.
                                if (!(Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow["Payee"])) || !(Operators.CompareString(dataRow["Payee"].ToString().Trim(), "TRANSCASH", TextCompare: false) == 0) || Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow["Memo"])) || !dataRow["Memo"].ToString().StartsWith("TC")))
                                {
                                    try
                                    {
                                        dataRow["Memo"] = dataRow["Memo"].ToString().Remove(dataRow["Memo"].ToString().Length - 1, 1);
                                    }
                                    catch (Exception ex2)
                                    {
                                        ProjectData.SetProjectError(ex2);
                                        ProjectData.ClearProjectError();
                                    }
                                }
                                dataTable.Rows.Add(dataRow);
                                // Only the first transaction row with a non-empty balance column
                                // sets the opening balance; the -9999999999 sentinel marks "not
                                // yet set" and is passed on unchanged when no row carries a
                                // balance.
                                num = ((decimal.Compare(num, -9999999999M) == 0 && !string.IsNullOrEmpty(array[5].Trim())) ? decimal.Parse(array[5].Replace(text5, string.Empty).Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB")) : num);
                            }
                        }
                        catch (Exception ex3)
                        {
                            ProjectData.SetProjectError(ex3);
                            if (dictionary3.ContainsKey(ex3.Message))
                            {
                                dictionary3[ex3.Message] = checked(dictionary3[ex3.Message] + 1);
                            }
                            else
                            {
                                dictionary3.Add(ex3.Message, 1);
                            }
                            ProjectData.ClearProjectError();
                        }
                    }
                    else if (!string.IsNullOrEmpty(array[0].Trim()) && array[0].Trim().Contains("Sort code"))
                    {
                        array = textFieldParser2.ReadFields();
                        text5 = array[4].Trim();
                        text4 = array[1].Trim();
                    }
                }
            }
            finally
            {
                if (textFieldParser2 != null)
                {
                    ((IDisposable)textFieldParser2).Dispose();
                }
            }
            // The account row and payee list are only built when at least one transaction was
            // loaded.
            if (dataTable.Rows.Count == 0)
            {
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            try
            {
                DataRow dataRow2 = dataTable2.NewRow();
                // Column order must match the accounts table: account number twice, account type,
                // currency passed in by the caller, opening balance as text, then 1.
                dataRow2.ItemArray = new object[]
                {
                    text4,
                    text4,
                    "Current / Checking",
                    text2,
                    Conversions.ToString(num),
                    1
                };
                dataTable2.Rows.Add(dataRow2);
            }
            catch (Exception ex4)
            {
                ProjectData.SetProjectError(ex4);
                if (dictionary3.ContainsKey(ex4.Message))
                {
                    dictionary3[ex4.Message] = checked(dictionary3[ex4.Message] + 1);
                }
                else
                {
                    dictionary3.Add(ex4.Message, 1);
                }
                ProjectData.ClearProjectError();
            }
            if (list.Count > 0)
            {
                // Payee names are cut to at most 32 characters after runs of whitespace are
                // collapsed to single spaces.
                Regex regex = new Regex(".{0,32}");
                foreach (string key in list)
                {
                    try
                    {
                        // The duplicate check compares the untrimmed key with existing names,
                        // while the stored name is normalized and cut, so two long names with the
                        // same first 32 characters can both be added.
                        if (!string.IsNullOrEmpty(key) && !(from x in dataTable3.Rows.Cast<object>()
                                                            select Conversions.ToString(((DataRow)x)["NAME"])).ToList<string>().Contains(key))
                        {
                            DataRow dataRow3 = dataTable3.NewRow();
                            dataRow3["NAME"] = regex.Match(Regex.Replace(key.Trim(), "\\s+", " ")).Value.Trim();
                            dataTable3.Rows.Add(dataRow3);
                        }
                    }
                    catch (Exception ex5)
                    {
                        ProjectData.SetProjectError(ex5);
                        if (dictionary3.ContainsKey(ex5.Message))
                        {
                            dictionary3[ex5.Message] = checked(dictionary3[ex5.Message] + 1);
                        }
                        else
                        {
                            dictionary3.Add(ex5.Message, 1);
                        }
                        ProjectData.ClearProjectError();
                    }
                }
            }
            dataTable.DefaultView.Sort = "Date, FITID ASC";
            toolStripStatusLabel.Text = "Ready ...";
            if (dictionary3.Count > 0)
            {
                StringBuilder stringBuilder = new StringBuilder();
                // Each distinct error message is listed once, followed by how many times it
                // occurred.
                Array.ForEach(dictionary3.Keys.ToArray(), delegate(string x)
                {
                    stringBuilder.Append(x + " (" + Conversions.ToString(dictionary3[x]) + ")\r\n");
                });
                MessageBox.Show(stringBuilder.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                stringBuilder.Length = 0;
            }
            // Column 1 of the transaction table is read as the date; the rows count was checked
            // above, so First and Last always exist.
            List<DateTime> list2 = (from x in dataTable.Rows.Cast<object>()
                                    select Conversions.ToDate(((DataRow)x)[1])
            into q
                                    orderby q
                                    select q).ToList<DateTime>();
            return new Dictionary<string, object>
            {
                { "startDate", list2.First() },
                { "endDate", list2.Last() },
                { "acType", "CR" },
                { "multiCurrency", false },
                { "accountNumber", null }
            };
        }
        /// <summary>
        /// Picks the delimiter by totalling the fields each line would have when split on commas
        /// and on tabs across the whole file; a tie goes to the comma.
        /// </summary>
        private static string DetectDelimiter(string filepath)
        {
            Dictionary<string, int> dictionary = new Dictionary<string, int>
            {
                { "cm", 0 },
                { "tb", 0 }
            };
            // Opened with the default encoding, unlike the parser, which reads Windows-1252; this
            // only affects counting when bytes differ, not the delimiter characters.
            using (StreamReader streamReader = new StreamReader(filepath))
            {
                checked
                {
                    while (!streamReader.EndOfStream)
                    {
                        try
                        {
                            string text = streamReader.ReadLine();
                            dictionary["cm"] += text.Split(',').Count();
                            dictionary["tb"] += text.Split('\t').Count<string>();
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
            }
            if (dictionary["tb"] <= dictionary["cm"])
            {
                return ",";
            }
            return "\t";
        }
    }
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
