/*
 * Imports a bank statement saved as an Excel workbook, or as an HTML file, into the transaction
 * and account tables the caller passes in. LoadFile asks the user for a file and gets an OLE DB
 * connection from GetConnection. It reads the first worksheet into a DataTable and walks its rows:
 * an "Account Number:" row sets the account for later rows, and each row whose first cell is a
 * date becomes one transaction. The caller's table, accounts and balances objects are filled in
 * place; the returned dictionary carries only the date range and fixed account settings. GetButton
 * supplies the toolbar button for this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace BarclaysNet
{
    /// <summary>
    /// Implements both members of IBasicInterface, each taking its inputs from an args dictionary.
    /// </summary>
    public class BarclaysNet : IBasicInterface
    {
        public bool ownDialog;

        public BarclaysNet()
        {
            ownDialog = true;
        }

        /// <summary>
        /// Expects args to hold table, filePath, currency, accounts, defAccount, progress and
        /// balances; a missing key throws before anything is changed. Returns null when the user
        /// cancels, no provider is found, the file cannot be read, or no row yields a transaction.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            List<string> defaultFormats = new List<string>();
            // Collects the current culture's general, long and short date patterns so that dates
            // stored as text can be matched exactly. The next statement adds the UI culture's
            // patterns, and Distinct drops the patterns the two cultures share.
            Array.ForEach(new[] { 'g', 'D', 'd' }, w => defaultFormats.AddRange(CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList()));
            Array.ForEach(new[] { 'g', 'D', 'd' }, w => defaultFormats.AddRange(CultureInfo.CurrentUICulture.DateTimeFormat.GetAllDateTimePatterns(w).ToList()));
            defaultFormats = defaultFormats.Distinct().ToList();

            DataRow transaction = null;
            DataRow rows = null;
            DateTime tDate = default(DateTime);
            // Counts the rows seen per date so each transaction gets a sequence number within its
            // day for its FITID.
            Dictionary<DateTime, int> fitidTally = new Dictionary<DateTime, int>();
            int errors = 0;

            // The caller's tables are emptied before the dialog opens, so cancelling still leaves
            // them empty.
            table.Rows.Clear();
            accounts.Clear();
            table.Columns["Account"].DefaultValue = "0123456789";

            using (OpenFileDialog browser = new OpenFileDialog
            {
                Title = "Select Barclays.Net (UK) file",
                Filter = "Excel 1997 - 2003 Files|*.xls;*.XLS|Excel Worksheets|*.xlsx;*.XLSX"
            })
            {
                if (browser.ShowDialog() == DialogResult.OK)
                {
                    // The chosen file replaces whatever filePath the caller passed.
                    filePath = browser.FileName;
                }
                else
                {
                    return null;
                }
            }
            OleDbConnection dbCon = GetConnection(filePath);
            DataTable sheet = new DataTable();
            // GetConnection returns null both when no ACE or Jet provider is registered and when
            // probing throws.
            if (Information.IsNothing(dbCon))
            {
                MessageBox.Show("Cannot load Excel file without either:\r\n1. Excel being installed.\r\nOR:\r\n2. Access DB Engine driver installed.\r\n\r\nClick on the help button below to download and install the Microsoft Access Database Engine Redistributable.", "Excel Error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, 0, "https://www.microsoft.com/en-gb/download/details.aspx?id=13255", "Access DB Engine Redistributables");
                return null;
            }
            else
            {
                try
                {
                    dbCon.Open();
                    // Only the first table in the schema is read; if there is none, Rows[0] throws
                    // and the catch below reports it.
                    DataTable tables = dbCon.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
                    // A closing bracket in the sheet name is doubled so the name stays inside the
                    // [ ] quoting.
                    using (OleDbDataAdapter myCommand = new OleDbDataAdapter($"SELECT * FROM [{Conversions.ToString(tables.Rows[0]["TABLE_NAME"]).Replace("]", "]]")}]", dbCon))
                    {
                        myCommand.Fill(sheet);
                    }
                    dbCon.Close();
                }
                catch (Exception ex)
                {
                    dbCon.Dispose();
                    MessageBox.Show("Error connecting to Excel file.\r\n" + ex.Message, "Excel Error.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return null; // If we cannot connect to the file there is nothing further to do, so quit the process.
                }
                // Maps lower-cased type texts to transaction type codes; any other type keeps the
                // CREDIT or DEBIT chosen from the sign.
                Dictionary<string, string> transactionTypes = new Dictionary<string, string> { { "bill payment", "PAYMENT" }, { "direct debit", "DIRECTDEBIT" }, { "standing order", "REPEATPMT" }, { "bank giro credit", "DEP" } };
                foreach (DataRow row in sheet.Rows)
                {
                    try
                    {
                        // Rows with an empty first cell are skipped, as are rows whose first cell
                        // is neither an account header nor a date.
                        if (!Information.IsDBNull(row[0]))
                        {
                            if (row[0].ToString().StartsWith("Account Number:"))
                            {
                                // Takes the first space-separated token after the label, e.g.
                                // "Account Number: 1234 Statement" gives "1234". It stays in force
                                // for every later row until another header appears.
                                defAccount = row[0].ToString().Replace("Account Number:", string.Empty).Trim().Split(' ').First().Replace("Statement", string.Empty).Trim();
                            }
                            else
                            {
                                // Native date cells pass IsDate; text dates must match one of the
                                // collected patterns exactly, which also fills tDate.
                                if (Information.IsDate(row[0]) || DateTime.TryParseExact(row[0].ToString(), defaultFormats.ToArray(), null, DateTimeStyles.None, out tDate))
                                {
                                    if (Information.IsDate(row[0]))
                                    {
                                        // The || above skips TryParseExact when IsDate succeeds,
                                        // so tDate must be taken from the cell here.
                                        tDate = Conversions.ToDate(row[0]);
                                    }
                                    if (fitidTally.ContainsKey(tDate))
                                    {
                                        fitidTally[tDate] += 1;
                                    }
                                    else
                                    {
                                        fitidTally.Add(tDate, 1);
                                    }
                                    transaction = table.NewRow();
                                    transaction["Date"] = tDate;
                                    // FITID is "FITID" plus yyyyMMdd plus the day's count padded
                                    // to three digits, so the third row sharing a date ends in
                                    // 003; counts past 999 just grow longer.
                                    transaction["FITID"] = $"FITID{Strings.Format(tDate, "yyyyMMdd")}{fitidTally[tDate].ToString("D3")}";
                                    // A value in column 3 is negated; otherwise column 4 is taken
                                    // as is. For example, 25.50 in column 3 gives -25.50.
                                    transaction["Amount"] = Operators.MultiplyObject(Information.IsDBNull(row[3]) ? row[4] : row[3], Information.IsDBNull(row[3]) ? 1 : -1);
                                    // A zero amount counts as DEBIT.
                                    transaction["TRNTYPE"] = Conversions.ToDecimal(transaction["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                                    if (!Information.IsDBNull(row[2])) // Type
                                    {
                                        if (transactionTypes.ContainsKey(row[2].ToString().ToLower()))
                                        {
                                            transaction["TRNTYPE"] = transactionTypes[row[2].ToString().ToLower()];
                                        }
                                    }
                                    // For a positive amount, column 2 becomes the payee and column
                                    // 1 the memo; for zero or negative amounts they swap.
                                    if (Conversions.ToDecimal(transaction["Amount"]) > 0)
                                    {
                                        transaction["Payee"] = row[2];
                                        transaction["Memo"] = row[1];
                                    }
                                    else
                                    {
                                        transaction["Payee"] = row[1];
                                        transaction["Memo"] = row[2];
                                    }
                                    transaction["Account"] = defAccount;
                                    if (!Information.IsDBNull(row[5])) // balance
                                    {
                                        // Every dated row with a balance overwrites the stored
                                        // value for this currency, so the last such row in sheet
                                        // order wins.
                                        if (balances.ContainsKey(currency))
                                        {
                                            balances[currency] = Conversions.ToDouble(row[5]);
                                        }
                                        else
                                        {
                                            balances.Add(currency, Conversions.ToDouble(row[5]));
                                        }
                                    }
                                    // A row the table rejects is counted and skipped rather than
                                    // ending the load.
                                    try
                                    {
                                        table.Rows.Add(transaction);
                                    }
                                    catch (Exception)
                                    {
                                        errors += 1;
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Any other failure in the row, such as a value that will not convert, is
                        // counted and the loop goes on.
                        errors += 1;
                    }
                }
                // The error count is only reported when nothing loaded; otherwise it is not shown.
                if (table.Rows.Count == 0)
                {
                    MessageBox.Show($"Error processing {errors.ToString()} transactions.", "File does not contain any valid transactions.");
                }
                else
                {
                    progress.Text = "Ready ... ";
                    // Sorting only the view leaves the rows in sheet order in the table itself.
                    table.DefaultView.Sort = "Date, FITID ASC";
                    // A single account row is added, with the last account number seen filling its
                    // first two columns.
                    rows = accounts.NewRow();
                    // The balance comes from a row with a balance, or from a balance the caller
                    // passed in for this currency; with neither it is zero.
                    rows.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", currency, balances.ContainsKey(currency) ? balances[currency] : 0 };
                    accounts.Rows.Add(rows);
                    // Rows whose FITID contains "Closing" are left out; the start and end dates
                    // are the earliest and latest of the remaining dates.
                    List<DateTime> dates = table.Rows.Cast<DataRow>().Where(x => !x["FITID"].ToString().Contains("Closing")).Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
                    // rates and accountNumber are returned null and multiCurrency false; acType is
                    // fixed to CR.
                    return new Dictionary<string, object> { { "startDate", dates.First() }, { "endDate", dates.Last() }, { "rates", null }, { "acType", "CR" }, { "multiCurrency", false }, { "accountNumber", null } };
                }
            }
            return null;
        }

        /// <summary>
        /// Returns a fixed-size, text-only button whose Tag carries the caller's version string;
        /// args must contain "version".
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Barclays .net (UK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Builds an unopened OLE DB connection for the file from the best provider found, or
        /// returns null.
        /// </summary>
        private OleDbConnection GetConnection(string filePath)
        {
            int textEncoding = 0;
            try
            {
                // Reads the whole file as text. A file containing "<html" gets the HTML import
                // settings, which only the ACE 12.0 branch uses; a read failure sets 2, which is
                // handled the same as 1.
                if (File.ReadAllText(filePath).Contains("<html"))
                {
                    textEncoding = 0;
                }
                else
                {
                    textEncoding = 1;
                }
            }
            catch (Exception)
            {
                textEncoding = 2;
            }
            try
            {
                FileInfo excel = new FileInfo(filePath);
                // Lists the names of the OLE DB providers registered on this machine.
                List<string> providers = new OleDbEnumerator().GetElements().Rows.Cast<DataRow>().Select(x => Conversions.ToString(x[0])).ToList();
                // Preference order is the exact ACE 12.0 provider, then any other ACE version,
                // then Jet 4.0, then any Jet version. HDR=No makes the first sheet row read as
                // data, so header lines arrive as rows for LoadFile to skip.
                if (providers.Contains("Microsoft.ACE.OLEDB.12.0"))
                {
                    return new OleDbConnection($"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={filePath};Extended Properties=\"{(textEncoding == 0 ? "HTML Import;HDR=No;IMEX=1" : "Excel 12.0;HDR=No")}\";");
                }
                else if (!Information.IsNothing(providers.Where(x => x.StartsWith("Microsoft.ACE.OLEDB")).Select(x => x).FirstOrDefault()))
                {
                    return new OleDbConnection($"Provider={providers.Where(x => x.StartsWith("Microsoft.ACE.OLEDB")).Select(x => x).FirstOrDefault().Trim()};Data Source={filePath};Extended Properties=\"Excel 12.0;HDR=NO;\"");
                }
                else if (providers.Contains("Microsoft.Jet.OLEDB.4.0"))
                {
                    return new OleDbConnection($"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={filePath};Extended Properties=\"Excel 8.0;HDR=NO;IMEX=1\"");
                }
                else if (!Information.IsNothing(providers.Where(x => x.StartsWith("Microsoft.Jet.OLEDB")).Select(x => x).FirstOrDefault()))
                {
                    return new OleDbConnection($"Provider={providers.Where(x => x.StartsWith("Microsoft.Jet.OLEDB")).Select(x => x).FirstOrDefault().Trim()};Data Source={filePath};Extended Properties=\"Excel 8.0;HDR=NO;IMEX=1;\"");
                }
                else
                {
                    return null;
                }
            }
            catch (Exception)
            {
                // Any failure here, such as the provider enumeration throwing, yields null, which
                // LoadFile reports as a missing driver.
                return null;
            }
        }
    }
}
