using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace MayBank
{
    /// <summary>
    /// Import plug-in for a bank's CSV statement export. LoadFile fills the caller's transaction
    /// and account tables and returns the statement details used for OFX export.
    /// </summary>
    public class MayBank : IBasicInterface
    {
        public MayBank()
        {
            // Tells the host that this importer shows its own file dialog.
            this.ownDialog = true;
        }

        /// <summary>
        /// Expects "table", "filePath", "currency", "accounts", "dateFormat", "defAccount",
        /// "progress" and "balances" in args. The file path and date format are read but not used,
        /// because the file comes from the dialog. Returns null if the dialog is cancelled, if no
        /// row loads, or if building the result throws.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result;
            DataTable dataTable = (DataTable)args["table"];
            Conversions.ToString(args["filePath"]);
            string text = Conversions.ToString(args["currency"]);
            DataTable dataTable2 = (DataTable)args["accounts"];
            Conversions.ToString(args["dateFormat"]);
            string text2 = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> dictionary = (Dictionary<string, double>)args["balances"];
            // Counts rows per date so that each row gets a sequence number within its day.
            Dictionary<DateTime, int> dictionary2 = new Dictionary<DateTime, int>();
            DateTime minValue = DateTime.MinValue;
            CultureInfo cultureInfo = CultureInfo.GetCultureInfo("en-US");
            // Maps each distinct exception message to how many rows failed with it.
            Dictionary<string, int> dictionary3 = new Dictionary<string, int>();
            List<DateTime> list = new List<DateTime>();
            string[] array = Array.Empty<string>();
            toolStripStatusLabel.Text = "Loading MayBank CSV file...";
            OpenFileDialog fd = new OpenFileDialog();
            fd.Title = "Select MayBank CSV file";
            fd.Filter = "CSV Files (*.csv)|*.csv;";
            using (fd)
            {
                if (fd.ShowDialog() == DialogResult.OK)
                {
                    // Both tables are cleared only after a file is chosen, so cancelling keeps the
                    // previous load. The balances dictionary is not cleared, so balances from an
                    // earlier load stay in it.
                    dataTable.Rows.Clear();
                    dataTable2.Rows.Clear();
                    // Reads the file as Windows-1252 text. Quoted fields may contain commas.
                    TextFieldParser textFieldParser = new TextFieldParser(fd.FileName, Encoding.GetEncoding(1252));
                    
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    textFieldParser.Delimiters = new string[]
                    {
                        ","
                    };
                    using (textFieldParser)
                    {
                        // The header row picks the layout. An empty file makes ReadFields return
                        // null, and indexing it throws outside any handler.
                        array = textFieldParser.ReadFields();
                        
                        // First layout: the account and currency come from each row, and the date,
                        // memo, reference and amounts sit at fixed columns 12 to 17.
                        if (array[0].Trim().ToLower().Equals("account number"))
                        {
                            while (!textFieldParser.EndOfData)
                            {
                                try
                                {
                                    array = textFieldParser.ReadFields();
                                    
                                    // Rows whose date fails ParseDate are skipped silently and are
                                    // not counted as errors.
                                    if (ParseDate(array[12].Trim(), ref minValue))
                                    {
                                        if (dictionary2.ContainsKey(minValue))
                                        {
                                            Dictionary<DateTime, int> dictionary4 = dictionary2;
                                            Dictionary<DateTime, int> dictionary5 = dictionary4;
                                            DateTime dateTime = minValue;
                                            DateTime key = dateTime;
                                            dictionary4[dateTime] = checked(dictionary5[key] + 1);
                                        }
                                        else
                                        {
                                            dictionary2.Add(minValue, 1);
                                        }
                                        DataRow dataRow = dataTable.NewRow();
                                        dataRow["Date"] = minValue;
                                        dataRow["Memo"] = array[14].Trim();
                                        // Column 16 is read when it is numeric, otherwise column
                                        // 17. The value keeps the sign written in the file.
                                        dataRow["Amount"] = double.Parse(array[((!Versioned.IsNumeric(array[16].Trim())) ? 17 : 16)], NumberStyles.Currency, cultureInfo);
                                        // Type depends only on whether column 17 holds a number,
                                        // not on the sign of the amount.
                                        dataRow["TRNTYPE"] = ((!Versioned.IsNumeric(array[17].Trim())) ? "DEBIT" : "CREDIT");
                                        dataRow["Reference"] = array[15].Trim();
                                        // FITID is the date plus a 3-digit count within that day.
                                        // For example, the second row on 5 Mar 2024 gives
                                        // FITID20240305002. It is unique only for 999 rows or
                                        // fewer per date, and only within a single file.
                                        dataRow["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", Conversions.ToDate(dataRow["Date"]), dictionary2[minValue]);
                                        dataRow["Account"] = array[0].Trim();
                                        dataRow["Currency"] = array[3].Trim();
                                        dataTable.Rows.Add(dataRow);
                                        // Only the first row seen for an account sets its balance,
                                        // taken from column 9.
                                        if (!dictionary.ContainsKey(array[0].Trim()))
                                        {
                                            dictionary.Add(array[0].Trim(), double.Parse(array[9].Trim(), NumberStyles.Currency, cultureInfo));
                                        }
                                        if (!list.Contains(minValue))
                                        {
                                            list.Add(minValue);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Any failure in a row, such as a short row or a bad number,
                                    // is tallied by message and the loop moves on. The date
                                    // counter may already have been incremented by then.
                                    ProjectData.SetProjectError(ex);
                                    Exception ex2 = ex;
                                    if (dictionary3.ContainsKey(ex2.Message))
                                    {
                                        Dictionary<string, int> dictionary4 = dictionary3;
                                        Dictionary<string, int> dictionary5 = dictionary4;
                                        string message;
                                        string key2 = message = ex2.Message;
                                        dictionary4[message] = checked(dictionary5[key2] + 1);
                                    }
                                    else
                                    {
                                        dictionary3.Add(ex2.Message, 1);
                                    }
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                        else
                        {
                            // Second layout: every row is filed under the default account passed
                            // in by the caller.
                            while (!textFieldParser.EndOfData)
                            {
                                try
                                {
                                    array = textFieldParser.ReadFields();

                                    if (ParseDate(array[2].Trim(), ref minValue))
                                    {
                                        if (dictionary2.ContainsKey(minValue))
                                        {
                                            Dictionary<DateTime, int> dictionary4 = dictionary2;
                                            Dictionary<DateTime, int> dictionary5 = dictionary4;
                                            DateTime dateTime = minValue;
                                            DateTime key3 = dateTime;
                                            dictionary4[dateTime] = checked(dictionary5[key3] + 1);
                                        }
                                        else
                                        {
                                            dictionary2.Add(minValue, 1);
                                        }
                                        DataRow dataRow2 = dataTable.NewRow();
                                        dataRow2["Date"] = minValue;
                                        dataRow2["Memo"] = string.Format("{0} {1}", array[4].Trim(), array[10].Trim()).Trim();
                                        // A positive number in column 6 is read and made negative
                                        // as a debit. Otherwise column 7 is read and kept as it
                                        // is. For example, 6 = "50.00" gives -50, while 6 empty
                                        // and 7 = "20" gives 20.
                                        dataRow2["Amount"] = double.Parse(array[(Versioned.IsNumeric(array[6].Trim()) && Conversions.ToDouble(array[6].Trim()) > 0.0) ? 6 : 7], NumberStyles.Currency, cultureInfo);
                                        dataRow2["Amount"] = Operators.MultiplyObject(dataRow2["Amount"], (Versioned.IsNumeric(array[6].Trim()) && Conversions.ToDouble(array[6].Trim()) > 0.0) ? -1 : 1);
                                        // Here the type follows the sign. Zero counts as CREDIT.
                                        dataRow2["TRNTYPE"] = ((!Operators.ConditionalCompareObjectLess(dataRow2["Amount"], 0, false)) ? "CREDIT" : "DEBIT");
                                        dataRow2["Reference"] = array[5].Trim();
                                        dataRow2["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", Conversions.ToDate(dataRow2["Date"]), dictionary2[minValue]);
                                        dataRow2["Account"] = text2;
                                        dataRow2["Currency"] = array[17].Trim();
                                        dataTable.Rows.Add(dataRow2);
                                        if (!dictionary.ContainsKey(text2))
                                        {
                                            // Opening balance comes from column 11 of the first
                                            // dated row.
                                            dictionary.Add(text2, double.Parse(array[11].Trim(), NumberStyles.Currency, cultureInfo));
                                        }
                                        if (!list.Contains(minValue))
                                        {
                                            list.Add(minValue);
                                        }
                                    }
                                }
                                catch (Exception ex3)
                                {
                                    ProjectData.SetProjectError(ex3);
                                    Exception ex4 = ex3;
                                    if (dictionary3.ContainsKey(ex4.Message))
                                    {
                                        Dictionary<string, int> dictionary4 = dictionary3;
                                        Dictionary<string, int> dictionary5 = dictionary4;
                                        string message2;
                                        string key4 = message2 = ex4.Message;
                                        dictionary4[message2] = checked(dictionary5[key4] + 1);
                                    }
                                    else
                                    {
                                        dictionary3.Add(ex4.Message, 1);
                                    }
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                    }
                }
                else
                {
                    return null;
                }
            }
            if (dataTable.Rows.Count == 0)
            {
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
            }
            else
            {
                try
                {
                    // Sorting only affects DefaultView. The row order in Rows stays as read.
                    dataTable.DefaultView.Sort = "Date, FITID ASC";
                    // One account row is made per distinct account found in the transactions.
                    foreach (object item in dataTable.Rows.Cast<object>().Select((object w) => (DataRow)w).Select((DataRow w) => w["Account"]).Distinct().ToList())
                    {
                        string text3 = Conversions.ToString(item);
                        DataRow dataRow3 = dataTable2.NewRow();
                        DataRow dataRow4 = dataRow3;
                        object[] array2 = new object[]
                        {
                            text3,
                            text3,
                            "Current / Checking",
                            text,
                            null
                        };
                        int num = 4;
                        double num5;
                        // With no stored balance, the fallback is the sum of every row in the
                        // table, not just this account's rows.
                        if (!dictionary.ContainsKey(text3))
                        {
                            IEnumerable<DataRow> source = dataTable.Rows.Cast<object>().Select((object w) => (DataRow)w);
                            num5 = source.Sum((DataRow w) => Conversions.ToDouble(w["Amount"]));
                        }
                        else
                        {
                            num5 = (dictionary[text3]);
                        }
                        array2[num] = num5;
                        // Array order must match the column order of the accounts table.
                        dataRow4.ItemArray = array2;
                        dataTable2.Rows.Add(dataRow3);
                    }
                    toolStripStatusLabel.Text = "Ready ...";
                    if (dictionary3.Count > 0)
                    {
                        StringBuilder errorText = new StringBuilder();
                        // Shows each error message with its count, one per line, once all rows are
                        // read.
                        Array.ForEach<string>(dictionary3.Keys.ToArray<string>(), delegate (string x)
                        {
                            errorText.Append(x + " (" + Conversions.ToString(dictionary3[x]) + ")\r\n");
                        });
                        MessageBox.Show(errorText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        errorText.Length = 0;
                    }
                    // The list has at least one date here, because every added row also added its
                    // date, so Min and Max do not throw.
                    Dictionary<string, object> dictionary6 = new Dictionary<string, object>
                    {
                        {
                            "startDate",
                            list.Min()
                        },
                        {
                            "endDate",
                            list.Max()
                        },
                        {
                            "acType",
                            "CR"
                        },
                        {
                            "multiCurrency",
                            false
                        }
                    };
                    Dictionary<string, object> dictionary7 = dictionary6;
                    string key5 = "accountNumber";
                    // Reports the account of the first row as the statement's account, even when
                    // several accounts were loaded.
                    dictionary7.Add(key5, dataTable.Rows.Cast<object>().Select((object x) => (DataRow)x).Select((DataRow x) => x["Account"]).FirstOrDefault<object>());
                    // Returns the same balances dictionary the caller passed in, now with the new
                    // entries.
                    dictionary6.Add("balances", dictionary);
                    result = dictionary6;
                }
                catch (Exception ex5)
                {
                    ProjectData.SetProjectError(ex5);
                    Exception ex6 = ex5;
                    ProjectData.ClearProjectError();
                    result = null;
                }
                return result;
            }
            return null;
        }

        private bool ParseDate(string value, ref DateTime result)
        {
            bool result2;
            // Only the first space-separated token is parsed, and the value must have exactly
            // three tokens, for example a date followed by a time and AM/PM.
            string[] array = value.Split(new char[]
            {
                ' '
            });
            // The invariant culture supplies the month names, so "MMM" matching does not depend
            // on the machine's locale.
            if (array.Length == 3 && DateTime.TryParseExact(array[0].Trim(), new string[]
            {
                "d/MMM/yyyy",
                "dd/MMM/yyyy",
                "d-MMM-yyyy",
                "dd-MMM-yyyy"
            }, CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
            {
                result2 = true;
            }
            else
            {
                result2 = false;
            }
            return result2;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // The "version" arg is stored in Tag. The fixed 140x35 size needs AutoSize turned off.
            return new ToolStripButton
            {
                Text = "MayBank (MY)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        public bool ownDialog;
    }
}
