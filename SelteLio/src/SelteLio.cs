/*
 * Imports bank transactions from an Excel sheet or a comma-separated text file into a DataTable
 * the caller supplies, and builds a toolbar button for the importer. LoadFile takes every input
 * and output table from its args dictionary. For .xls/.xlsx names it reads through an OLE DB
 * connection from getConnection, and for any other name it uses a TextFieldParser. Each dated row
 * becomes a transaction with a per-day FITID. Running balances held in dBalance records give one
 * closing balance, which goes into the shared balances dictionary and into a single accounts row,
 * and row-level failures are reported together at the end.
 */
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

        /// <summary>
        /// Builds an unopened Excel connection from the OLE DB providers registered on the machine.
        /// It tries ACE 12.0 first, then any ACE-named provider, then Jet 4.0 for .xls names only.
        /// It returns null when none fits or any step throws, so an .xlsx file on a machine with
        /// only Jet yields null, which LoadFile treats as a missing driver.
        /// </summary>
        private OleDbConnection getConnection(string filePath)
        {
            try
            {
                FileInfo fi = new FileInfo(filePath);
                OleDbEnumerator enumerator = new OleDbEnumerator();
                List<string> providerNames = (from x in enumerator.GetElements().Rows.Cast<object>() select Conversions.ToString(((DataRow)x)[0])).ToList();
                if (providerNames.Contains("Microsoft.ACE.OLEDB.12.0"))
                {
                    return new OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + filePath + ";Extended Properties=\"Excel 12.0;HDR=NO;\"");
                }

                // Any other ACE version is accepted as a fallback. This string also uses HDR=NO,
                // so the first sheet row is kept as data and columns are read by position.
                if (!Information.IsNothing(providerNames.Where(x => x.StartsWith("Microsoft.ACE.OLEDB")).Select(x => x).FirstOrDefault()))
                {
                    return new OleDbConnection("Provider=" + providerNames.Where(x => x.StartsWith("Microsoft.ACE.OLEDB")).Select(x => x).FirstOrDefault().Trim() + ";Data Source=" + filePath + ";Extended Properties=\"Excel 12.0;HDR=NO;\"");
                }

                // Jet is offered only when the extension is .xls, compared without case; unlike
                // the ACE strings, this one adds IMEX=1.
                if (fi.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase))
                {
                    if (providerNames.Contains("Microsoft.Jet.OLEDB.4.0"))
                    {
                        return new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + filePath + ";Extended Properties=\"Excel 8.0;HDR=NO;IMEX=1\"");
                    }
                }

            }
            catch (Exception ex)
            {
                // Any failure, such as one while enumerating providers, is recorded and cleared at
                // once, so the method falls through to return null instead of throwing.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }

            return null;
        }

        /// <summary>
        /// Reads its inputs by fixed keys from args and fills table, accounts and balances in place
        /// for the caller. It returns null when the Excel driver is missing, the workbook cannot be
        /// opened, or no row produced a transaction; otherwise it returns a summary dictionary. A
        /// missing key or a value of the wrong type throws before any table is cleared.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            string dateFormat = Conversions.ToString(args["dateFormat"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            object payeeNames = from x in ((DataTable)args["payeeTable"]).Rows.Cast<object>() select Conversions.ToString(((DataRow)x)["NAME"]);
            List<dBalance> runningBalances = new List<dBalance>();
            // Maps each distinct exception message to the number of rows that failed with it, so a
            // repeated error produces one line in the final report.
            var exceptions = new Dictionary<string, int>();
            var allDateFormats = new List<string>();
            // Gathers the current culture's general, long and short date patterns, which are used
            // only when dateFormat is "Default".
            Array.ForEach(new[] { 'g', 'D', 'd' }, w =>
            {
                allDateFormats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList());
            });
            DataRow transactionRow = null;
            DataRow accountRow = null;
            // Counts the transactions seen so far for each date; the count becomes the FITID
            // suffix and keeps IDs distinct within a date.
            Dictionary<DateTime, int> rowsPerDate = new Dictionary<DateTime, int>();
            // Both output tables are emptied up front, so an early return leaves them empty rather
            // than holding a previous file's rows.
            table.Rows.Clear();
            accounts.Rows.Clear();
            // The extension check ignores case. The "xls" test also matches names ending in "xlsx".
            if (filePath.EndsWith("xlsx", StringComparison.OrdinalIgnoreCase) | filePath.EndsWith("xls", StringComparison.OrdinalIgnoreCase))
            {
                OleDbConnection oleDbConnection = getConnection(filePath);
                DataTable sheetTable = new DataTable();
                if (oleDbConnection is null)
                {
                    // Without a usable provider, the user is told and null is returned; table and
                    // accounts have already been cleared.
                    MessageBox.Show("Cannot load Excel file without either:\r\n1. Excel being installed.\r\nOR:\r\n2. Access DB Engine driver installed.\r\n\r\nClick on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, (MessageBoxOptions)0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables");
                    return null;
                }

                try
                {
                    oleDbConnection.Open();
                    // Only schema entries of type TABLE are listed, and only the first of them is
                    // read.
                    DataTable oleDbSchemaTable = oleDbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[4]
                    {
                        null,
                        null,
                        null,
                        "TABLE"
                    });
                    // A ']' in the name is doubled so the bracketed identifier cannot close early.
                    // If the schema lists no tables, Rows[0] throws and the catch below reports
                    // it.
                    using (OleDbDataAdapter oleDbDataAdapter = new OleDbDataAdapter("SELECT * FROM [" + Conversions.ToString(oleDbSchemaTable.Rows[0]["TABLE_NAME"]).Replace("]", "]]") + "]", oleDbConnection))
                    {
                        oleDbDataAdapter.Fill(sheetTable);
                    }
                    oleDbConnection.Close();
                }
                catch (Exception ex)
                {
                    // On failure the connection is disposed and null is returned, so no partial
                    // sheet is imported.
                    oleDbConnection.Dispose();
                    ProjectData.SetProjectError(ex);
                    MessageBox.Show("Error connecting to Excel file.\r\n" + ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    ProjectData.ClearProjectError();
                    return null;
                }

                foreach (DataRow sheetRow in sheetTable.Rows)
                {
                    // Rows whose first cell is not a date, such as a heading row that HDR=NO
                    // leaves in the data, are skipped silently and are not counted as errors.
                    if (!Information.IsDate(RuntimeHelpers.GetObjectValue(sheetRow[0])))
                        continue;

                    // Columns are read by fixed position: 0 date, 2 amount, 3 memo, 4 reference, 5
                    // running balance; column 1 is not read. An exception here is tallied and the
                    // loop moves on to the next row.
                    try
                    {
                        transactionRow = table.NewRow();
                        transactionRow["Date"] = RuntimeHelpers.GetObjectValue(sheetRow[0]);
                        // A numeric cell is stored as it is. Any other value is parsed as text
                        // with en-US separators and NumberStyles.Any, and a failed parse lands in
                        // the catch.
                        transactionRow["Amount"] = RuntimeHelpers.GetObjectValue(Information.IsNumeric(RuntimeHelpers.GetObjectValue(sheetRow[2])) ? sheetRow[2] : double.Parse(Conversions.ToString(RuntimeHelpers.GetObjectValue(sheetRow[2])), NumberStyles.Any, new CultureInfo("en-US")));
                        // Only a strictly positive amount is a CREDIT; zero counts as DEBIT.
                        transactionRow["TRNTYPE"] = Operators.ConditionalCompareObjectGreater(transactionRow["Amount"], 0, TextCompare: false) ? "CREDIT" : "DEBIT";
                        transactionRow["Memo"] = RuntimeHelpers.GetObjectValue(Information.IsDBNull(RuntimeHelpers.GetObjectValue(sheetRow[3])) ? string.Empty : sheetRow[3]);
                        if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(sheetRow[4])))
                        {
                            transactionRow["Reference"] = RuntimeHelpers.GetObjectValue(sheetRow[4]);
                        }

                        if (rowsPerDate.ContainsKey(Conversions.ToDate(sheetRow[0])))
                        {
                            rowsPerDate[Conversions.ToDate(sheetRow[0])]++;
                        }
                        else
                        {
                            rowsPerDate.Add(Conversions.ToDate(sheetRow[0]), 1);
                        }

                        // The ID joins the date as yyyyMMdd with the per-date count padded to
                        // three digits, so the second row on a day ends in 002; past 999 the
                        // suffix grows to four digits.
                        transactionRow["FITID"] = "FITID" + Strings.Format(RuntimeHelpers.GetObjectValue(sheetRow[0]), "yyyyMMdd") + rowsPerDate[Conversions.ToDate(sheetRow[0])].ToString("D3");
                        transactionRow["Account"] = defAccount;
                        transactionRow["Currency"] = currency;
                        table.Rows.Add(transactionRow);
                        // The balance cell is optional; a blank or unparseable value just records
                        // no balance for this row.
                        if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(sheetRow[5])))
                        {
                            decimal runningBalance = 0m;
                            // The null provider makes this parse use the current culture, unlike
                            // the en-US amount parse above.
                            if (decimal.TryParse(Conversions.ToString(sheetRow[5]), NumberStyles.Any, null, out runningBalance))
                            {
                                runningBalances.Add(new dBalance
                                {
                                    tDate = Conversions.ToDate(transactionRow["Date"]),
                                    bCur = Conversions.ToString(transactionRow["Currency"]),
                                    act = Conversions.ToString(transactionRow["Account"]),
                                    tBal = runningBalance
                                });
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        if (exceptions.ContainsKey(ex.Message))
                        {
                            exceptions[ex.Message]++;
                        }
                        else
                        {
                            exceptions.Add(ex.Message, 1);
                        }

                        ProjectData.ClearProjectError();
                    }
                }
            }
            else
            {
                // Any other extension is read as comma-separated text in code page 1252, and
                // quoted fields may hold commas.
                TextFieldParser textFieldParser = new TextFieldParser(filePath, Encoding.GetEncoding(1252))
                {
                    HasFieldsEnclosedInQuotes = true,
                    Delimiters = new string[1]
                    {
                        ","
                    }
                };
                try
                {
                    string[] fields = null;
                    while (!textFieldParser.EndOfData)
                    {
                        fields = textFieldParser.ReadFields();
                        // A line with an empty first field is skipped without being tallied.
                        if (string.IsNullOrEmpty(fields[0]))
                            continue;

                        // The exact formats are tried first. A culture-aware parse is tried only
                        // if they fail, so an ambiguous day/month value follows the chosen
                        // format.
                        if (!DateTime.TryParseExact(fields[0].Trim(), (dateFormat == "Default") ? allDateFormats.ToArray() : new string[1]
                                                                                                                                                                                  {
                                                                                                                                                                                      dateFormat
                                                                                                                                                                                  }, null, DateTimeStyles.None, out DateTime date) && !DateTime.TryParse(fields[0].Trim(), out date))
                            continue;

                        try
                        {
                            transactionRow = table.NewRow();
                            transactionRow["Date"] = date;
                            // Unlike the Excel branch, the amount is parsed with the current
                            // culture. A line with fewer than three fields throws here into the
                            // per-line catch.
                            transactionRow["Amount"] = double.Parse(fields[2].Trim());
                            transactionRow["TRNTYPE"] = Operators.ConditionalCompareObjectGreater(transactionRow["Amount"], 0, TextCompare: false) ? "CREDIT" : "DEBIT";
                            transactionRow["Memo"] = string.IsNullOrEmpty(fields[3]) ? string.Empty : fields[3].Trim();
                            // fields[4] is trimmed before the test, so a reference made only of
                            // whitespace is left unset.
                            if (!string.IsNullOrEmpty(fields[4].Trim()))
                            {
                                transactionRow["Reference"] = fields[4].Trim();
                            }

                            if (rowsPerDate.ContainsKey(date))
                            {
                                rowsPerDate[date] = rowsPerDate[date] + 1;
                            }
                            else
                            {
                                rowsPerDate.Add(date, 1);
                            }

                            // Uses the same per-date FITID scheme as the Excel branch, keyed on
                            // the parsed date value.
                            transactionRow["FITID"] = "FITID" + Strings.Format(date, "yyyyMMdd") + rowsPerDate[date].ToString("D3");
                            transactionRow["Account"] = defAccount;
                            transactionRow["Currency"] = currency;
                            table.Rows.Add(transactionRow);
                            // With no balance field, the rest of this iteration is skipped; the
                            // transaction has already been added.
                            if (string.IsNullOrEmpty(fields[5]))
                                continue;

                            decimal runningBalance = 0m;
                            if (decimal.TryParse(fields[5].Trim(), NumberStyles.Any, null, out runningBalance))
                            {
                                runningBalances.Add(new dBalance
                                {
                                    tDate = Conversions.ToDate(transactionRow["Date"]),
                                    bCur = Conversions.ToString(transactionRow["Currency"]),
                                    act = Conversions.ToString(transactionRow["Account"]),
                                    tBal = runningBalance
                                });
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            if (exceptions.ContainsKey(ex.Message))
                            {
                                exceptions[ex.Message]++;
                            }
                            else
                            {
                                exceptions.Add(ex.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                }
                finally
                {
                    // The parser is disposed even when reading throws; such an exception is not
                    // caught here and leaves LoadFile.
                    if (textFieldParser != null)
                    {
                        ((IDisposable)textFieldParser).Dispose();
                    }
                }
            }

            if (table.Rows.Count == 0)
            {
                // The problem is reported on the status label instead of in a dialog; accounts
                // stays empty and balances is left untouched.
                toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
                return null;
            }

            // The balance is the latest running balance parsed, 0 when there is none. Add throws if
            // the caller's dictionary already holds this currency.
            balances.Add(currency, (double)runningBalances.OrderBy(x => x.tDate).Select(x => x.tBal).DefaultIfEmpty(0m).Last());
            // Dates are read from column position 1 of the caller's table, so that position must
            // hold the Date column; once sorted, they supply startDate and endDate.
            var transactionDates = table.AsEnumerable().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
            // Only the default view is sorted; the rows themselves stay in file order.
            table.DefaultView.Sort = "Date, FITID ASC";
            accountRow = accounts.NewRow();
            // Values follow the accounts table's column order: the account number twice, a fixed
            // account type label, the currency and the closing balance.
            accountRow.ItemArray = new object[5]
            {
                defAccount,
                defAccount,
                "Savings / Deposit",
                currency,
                balances[currency]
            };
            accounts.Rows.Add(accountRow);
            toolStripStatusLabel.Text = "Ready ...";
            if (exceptions.Count > 0)
            {
                StringBuilder eString = new StringBuilder();
                // Each distinct message becomes one line with its count in brackets, so a message
                // seen four times ends in "(4)".
                Array.ForEach(exceptions.Keys.ToArray(), x => eString.Append(x + " (" + Conversions.ToString(exceptions[x]) + ")\r\n"));
                MessageBox.Show(eString.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                eString.Length = 0;
            }

            // The summary describes a single savings-type account in one currency; balances is the
            // caller's own dictionary, which now holds the added entry.
            var result = new Dictionary<string, object>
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
            return result;
        }

        /// <summary>
        /// Creates a fixed-size, text-only toolbar button whose Tag is the string form of
        /// args["version"]; that is the only key it reads.
        /// </summary>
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

        /// <summary>
        /// Holds one parsed running balance with the date, currency and account of its transaction;
        /// LoadFile keeps only the latest tBal.
        /// </summary>
        public struct dBalance
        {
            public DateTime tDate;

            public string bCur;

            public string act;

            public decimal tBal;
        }
    }
}
