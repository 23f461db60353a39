using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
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


namespace SelteLio
{
    public class SelteLio : IBasicInterface
    {
        public SelteLio()
        {
        }

        private OleDbConnection getConnection(string filePath)
        {
            try
            {
                FileInfo fi = new FileInfo(filePath);
                OleDbEnumerator enumerator = new OleDbEnumerator();
                // Each row of the enumerator table holds a provider name in column 0, for example
                // "Microsoft.ACE.OLEDB.12.0".
                List<string> list = (from x in enumerator.GetElements().Rows.Cast<object>() select Conversions.ToString(((DataRow)x)[0])).ToList();
                if (list.Contains("Microsoft.ACE.OLEDB.12.0"))
                {
                    // The exact ACE 12.0 provider is preferred. HDR=NO keeps the first sheet row
                    // as data, so columns are read by position rather than by header name.
                    return new OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + filePath + ";Extended Properties=\"Excel 12.0;HDR=NO;\"");
                }

                // Any other ACE version is accepted as a fallback. This string also uses HDR=NO,
                // so the first sheet row is kept as data and columns are read by position.
                if (!Information.IsNothing(list.Where(x => x.StartsWith("Microsoft.ACE.OLEDB")).Select(x => x).FirstOrDefault()))
                {
                    return new OleDbConnection("Provider=" + list.Where(x => x.StartsWith("Microsoft.ACE.OLEDB")).Select(x => x).FirstOrDefault().Trim() + ";Data Source=" + filePath + ";Extended Properties=\"Excel 12.0;HDR=NO;\"");
                }

                // Jet is tried only for .xls files, because it cannot open the newer .xlsx format.
                if (fi.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase))
                {
                    if (list.Contains("Microsoft.Jet.OLEDB.4.0"))
                    {
                        // IMEX=1 reads mixed-type columns as text, so a date or amount column that
                        // holds some text cells still loads.
                        return new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + filePath + ";Extended Properties=\"Excel 8.0;HDR=NO;IMEX=1\"");
                    }
                }

            }
            catch (Exception ex)
            {
                // Any failure while enumerating providers is swallowed and falls through to null,
                // which the caller reports as a missing Excel driver.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }

            return null;
        }

        /// <summary>
        /// Clears and refills the caller's transaction and account tables. Returns null when the
        /// file cannot be opened or yields no transactions. Expected columns by position: 0 date, 2
        /// amount, 3 memo, 4 reference, 5 running balance.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string text = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            object arg = from x in ((DataTable)args["payeeTable"]).Rows.Cast<object>() select Conversions.ToString(((DataRow)x)["NAME"]);
            List<dBalance> list = new List<dBalance>();
            var exceptions = new Dictionary<string, int>();
            var allDateFormats = new List<string>();
            // Collects the current culture's general, long and short date patterns. The CSV path
            // tries them when dateFormat is "Default".
            Array.ForEach(new[] { 'g', 'D', 'd' }, w =>
            {
                allDateFormats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList());
            });
            DataRow dataRow = null;
            DataRow dataRow2 = null;
            Dictionary<DateTime, int> dictionary = new Dictionary<DateTime, int>();
            table.Rows.Clear();
            accounts.Rows.Clear();
            // The extension check is case-sensitive, so "FILE.XLSX" is parsed as CSV. The "xls"
            // test also matches names ending in "xlsx".
            if (text.EndsWith("xlsx") | text.EndsWith("xls"))
            {
                OleDbConnection oleDbConnection = getConnection(text);
                DataTable dataTable = new DataTable();
                if (oleDbConnection is null)
                {
                    MessageBox.Show("Cannot load Excel file without either:\r\n1. Excel being installed.\r\nOR:\r\n2. Access DB Engine driver installed.\r\n\r\nClick on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables");
                    Dictionary<string, object> result = null;
                    return result;
                }

                try
                {
                    oleDbConnection.Open();
                    // Only the first table that the schema lists is read. If the workbook has no
                    // sheets, Rows[0] throws and is reported as a connection error.
                    DataTable oleDbSchemaTable = oleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[4]
                    {
                        null,
                        null,
                        null,
                        "TABLE"
                    });
                    // Any "]" in the sheet name is doubled so the bracketed identifier stays
                    // valid.
                    using (OleDbDataAdapter oleDbDataAdapter = new OleDbDataAdapter("SELECT * FROM [" + Conversions.ToString(oleDbSchemaTable.Rows[0]["TABLE_NAME"]).Replace("]", "]]") + "]", oleDbConnection))
                    {
                        oleDbDataAdapter.Fill(dataTable);
                    }
                    oleDbConnection.Close();
                }
                catch (Exception objectValue)
                {
                    ProjectData.SetProjectError(objectValue);
                    Exception ex = objectValue;
                    MessageBox.Show("Error connecting to Excel file.\r\n" + ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    Dictionary<string, object> result2 = null;
                    ProjectData.ClearProjectError();
                    return result2;
                }

                foreach (DataRow item in dataTable.Rows)
                {
                    DataRow dataRow3 = item;
                    // Header, title and summary rows are skipped because their first cell is not a
                    // date.
                    if (!Information.IsDate(RuntimeHelpers.GetObjectValue(dataRow3[0])))
                        continue;

                    try
                    {
                        dataRow = table.NewRow();
                        dataRow["Date"] = RuntimeHelpers.GetObjectValue(dataRow3[0]);
                        // Non-numeric cells are parsed with en-US rules, where "," is a thousands
                        // separator. A failed parse lands in the per-row catch, and only that row
                        // is dropped.
                        dataRow["Amount"] = RuntimeHelpers.GetObjectValue(Information.IsNumeric(RuntimeHelpers.GetObjectValue(dataRow3[2])) ? dataRow3[2] : double.Parse(Conversions.ToString(RuntimeHelpers.GetObjectValue(dataRow3[2])), NumberStyles.Any, new CultureInfo("en-US")));
                        // A zero amount is typed DEBIT, because only values greater than 0 count
                        // as CREDIT.
                        dataRow["TRNTYPE"] = Operators.ConditionalCompareObjectGreater(dataRow["Amount"], 0, TextCompare: false) ? "CREDIT" : "DEBIT";
                        dataRow["Memo"] = RuntimeHelpers.GetObjectValue(Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow3[3])) ? string.Empty : dataRow3[3]);
                        if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow3[4])))
                        {
                            dataRow["Reference"] = RuntimeHelpers.GetObjectValue(dataRow3[4]);
                        }

                        // Counts the rows seen for each date so that every FITID on the same day
                        // is distinct.
                        if (dictionary.ContainsKey(Conversions.ToDate(dataRow3[0])))
                        {
                            IDictionary<DateTime, int> transactionCounter = dictionary;
                            DateTime date = Conversions.ToDate(dataRow3[0]);
                            transactionCounter[date]++;
                        }
                        else
                        {
                            dictionary.Add(Conversions.ToDate(dataRow3[0]), 1);
                        }

                        // Example: the third row on 5 March 2024 gets "FITID20240305003". D3 pads
                        // to three digits, and a 1000th row on the same day would give four
                        // digits.
                        dataRow["FITID"] = "FITID" + Strings.Format(RuntimeHelpers.GetObjectValue(dataRow3[0]), "yyyyMMdd") + dictionary[Conversions.ToDate(dataRow3[0])].ToString("D3");
                        dataRow["Account"] = defAccount;
                        dataRow["Currency"] = currency;
                        table.Rows.Add(dataRow);
                        // The counter is bumped before table.Rows.Add. A row that fails after this
                        // point still uses up a sequence number, so the IDs can skip.
                        if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow3[5])))
                        {
                            decimal result3 = 0m;
                            if (decimal.TryParse(Conversions.ToString(dataRow3[5]), NumberStyles.Any, null, out result3))
                            {
                                list.Add(new dBalance
                                {
                                    tDate = Conversions.ToDate(dataRow["Date"]),
                                    bCur = Conversions.ToString(dataRow["Currency"]),
                                    act = Conversions.ToString(dataRow["Account"]),
                                    tBal = result3
                                });
                            }
                        }
                    }
                    catch (Exception ex2)
                    {
                        ProjectData.SetProjectError(ex2);
                        Exception ex3 = ex2;
                        // Errors are grouped by message with a count, so a repeated failure is
                        // reported once after loading finishes.
                        if (exceptions.ContainsKey(ex3.Message))
                        {
                            IDictionary<string, int> exceptions1 = exceptions;
                            string message = ex3.Message;
                            exceptions1[message]++;
                        }
                        else
                        {
                            exceptions.Add(ex3.Message, 1);
                        }

                        ProjectData.ClearProjectError();
                    }
                }
            }
            else
            {
                // The CSV is read as Windows-1252 text, with quoted fields allowed to contain
                // commas.
                TextFieldParser textFieldParser = new TextFieldParser(text, Encoding.GetEncoding(1252))
                {
                    HasFieldsEnclosedInQuotes = true,
                    Delimiters = new string[1]
                    {
                        ","
                    }
                };
                try
                {
                    string[] array = null;
                    while (!textFieldParser.EndOfData)
                    {
                        array = textFieldParser.ReadFields();
                        // Rows with an empty first field, such as blanks or trailers, are skipped.
                        // A row that is shorter than six fields throws at the indexing below and
                        // is counted as an error.
                        if (string.IsNullOrEmpty(array[0]))
                            continue;

                        // The exact formats are tried first. A culture-aware parse is tried only
                        // if they fail, so an ambiguous day/month value follows the chosen
                        // format.
                        if (!DateTime.TryParseExact(array[0].Trim(), (dateFormat == "Default") ? allDateFormats.ToArray() : new string[1]
                                                                                                                                                                                  {
                                                                                                                                                                                      dateFormat
                                                                                                                                                                                  }, null, DateTimeStyles.None, out DateTime result4) && !DateTime.TryParse(array[0].Trim(), out result4))
                            continue;

                        try
                        {
                            dataRow = table.NewRow();
                            dataRow["Date"] = result4;
                            // The amount is parsed with the current culture, which differs from
                            // the en-US parsing used on the Excel path.
                            dataRow["Amount"] = double.Parse(array[2].Trim());
                            dataRow["TRNTYPE"] = Operators.ConditionalCompareObjectGreater(dataRow["Amount"], 0, TextCompare: false) ? "CREDIT" : "DEBIT";
                            dataRow["Memo"] = string.IsNullOrEmpty(array[3]) ? string.Empty : array[3].Trim();
                            if (!string.IsNullOrEmpty(array[4].Trim()))
                            {
                                dataRow["Reference"] = array[4].Trim();
                            }

                            if (dictionary.ContainsKey(result4))
                            {
                                IDictionary<DateTime, int> dictionary2 = dictionary;
                                IDictionary<DateTime, int> dictionary3 = dictionary;
                                DateTime key = result4;
                                int num3 = dictionary3[key];
                                dictionary2[key] = num3 + 1;
                            }
                            else
                            {
                                dictionary.Add(result4, 1);
                            }

                            dataRow["FITID"] = "FITID" + Strings.Format(result4, "yyyyMMdd") + dictionary[result4].ToString("D3");
                            dataRow["Account"] = defAccount;
                            dataRow["Currency"] = currency;
                            table.Rows.Add(dataRow);
                            // An empty balance field ends processing for this row, but the
                            // transaction itself has already been added.
                            if (string.IsNullOrEmpty(array[5]))
                                continue;

                            decimal result5 = 0m;
                            if (decimal.TryParse(array[5].Trim(), NumberStyles.Any, null, out result5))
                            {
                                list.Add(new dBalance
                                {
                                    tDate = Conversions.ToDate(dataRow["Date"]),
                                    bCur = Conversions.ToString(dataRow["Currency"]),
                                    act = Conversions.ToString(dataRow["Account"]),
                                    tBal = result5
                                });
                            }
                        }
                        catch (Exception ex4)
                        {
                            ProjectData.SetProjectError(ex4);
                            Exception ex5 = ex4;
                            if (exceptions.ContainsKey(ex5.Message))
                            {
                                IDictionary<string, int> dictionary5 = exceptions;
                                string message = ex5.Message;
                                dictionary5[message]++;
                            }
                            else
                            {
                                exceptions.Add(ex5.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                }
                finally
                {
                    if (textFieldParser != null)
                    {
                        ((IDisposable)textFieldParser).Dispose();
                    }
                }
            }

            // No row parsed to a dated transaction, so nothing is returned.
            if (table.Rows.Count == 0)
            {
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
                Dictionary<string, object> result = null;
                return result;
            }

            // The balance is the latest running balance parsed, 0 when there is none. Add throws if
            // the caller's dictionary already holds this currency.
            balances.Add(currency, (double)list.OrderBy(x => x.tDate).Select(x => x.tBal).DefaultIfEmpty(0m).Last());
            // Column 1 is assumed to be Date. Sorting gives the earliest and latest dates for the
            // result.
            var transactionDates = table.AsEnumerable().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
            table.DefaultView.Sort = "Date, FITID ASC";
            dataRow2 = accounts.NewRow();
            // Column order must match the accounts table: id, name, type, currency, balance.
            dataRow2.ItemArray = new object[5]
            {
                defAccount,
                defAccount,
                "Savings / Deposit",
                currency,
                balances[currency]
            };
            accounts.Rows.Add(dataRow2);
            toolStripStatusLabel.Text = "Ready ...";
            if (exceptions.Count > 0)
            {
                StringBuilder eString = new StringBuilder();
                // Each distinct error is listed with its count, for example "Input string was not
                // in a correct format. (4)".
                Array.ForEach(exceptions.Keys.ToArray(), x => eString.Append(x + " (" + Conversions.ToString(exceptions[x]) + ")\r\n"));
                MessageBox.Show(eString.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                eString.Length = 0;
            }

            var result1 = new Dictionary<string, object>
            {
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
                    "SA"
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
                }
            };
            return result1;
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "BrimeNex CornerStone",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        public struct dBalance
        {
            public DateTime tDate;

            public string bCur;

            public string act;

            public decimal tBal;
        }
    }
}
