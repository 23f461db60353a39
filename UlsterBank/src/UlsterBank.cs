/*
 * Imports a bank CSV export chosen by the user into tables owned by the caller, which calls it
 * through IBasicInterface. LoadFile shows a file dialog and parses each line with TextFieldParser
 * into rows of the passed-in transaction table. It then adds one account row per distinct account
 * number and returns a dictionary holding the date range, the account type and a multi-currency
 * flag. The tables and the grid cell in args are filled in place, and the return value is null
 * when nothing is loaded. GetButton builds the toolbar entry for this importer.
 */
namespace UlsterBank
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Drawing;
    using System.Globalization;
    using System.Linq;
    using System.Windows.Forms;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using Microsoft.VisualBasic.FileIO;

    /// <summary>
    /// Holds no state between calls apart from the ownDialog flag; each LoadFile call reads and
    /// writes only what arrives in args.
    /// </summary>
    public class UlsterBank : IBasicInterface
    {

        public bool ownDialog;

        // Default constructor
        public UlsterBank()
        {
            this.ownDialog = true;
        }

        // Loads file
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> returnData;
            // Every key read here must be present in args and hold the cast type, or a
            // KeyNotFoundException or InvalidCastException is thrown before the dialog opens.
            var ulsterCSV = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currencyField = Conversions.ToString(args["currency"]);
            var priCurField = (DataGridViewComboBoxCell)args["priCur"];
            string dateFormatField = Conversions.ToString(args["dateFormat"]);
            var acctsTable = (DataTable)args["accounts"];
            string defAcc = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var payeeList = from x in ((DataTable)args["payeeTable"]).Rows.Cast<object>() select Conversions.ToString(((DataRow)x)["NAME"]);
            DataRow row = null;
            DataRow newRow = null;
            string[] RowSections = null;
            DateTime transDate = DateTime.MinValue;
            // Counts the transactions seen so far for each date; the running count becomes the
            // sequence suffix of that row's FITID.
            var dupeDates = new Dictionary<DateTime, int>();
            var errors = new List<string>();
            // Collects each distinct non-empty value from column 15, in first-seen order.
            var warnings = new List<string>();
            string[] csvHeader = {
        "Sort Code",
        "Account Number",
        "Account Alias",
        "Account Short Name",
        "Currency",
        "Account Type",
        "BIC",
        "Bank Name",
        "Branch Name",
        "Date",
        "Narrative #1",
        "Narrative #2",
        "Narrative #3",
        "Narrative #4",
        "Narrative #5",
        "Type",
        "Debit",
        "Credit"
      };

            // Ask the user for the CSV file.
            using (var openTransactionsCSV = new OpenFileDialog()
            {
                Title = "Select Ulsterbank file",
                Filter = "Ulsterbank csv Files (*.csv,)|*.csv;"
            })
            {
                // Cancelling the dialog returns null and leaves the caller's tables untouched.
                if (openTransactionsCSV.ShowDialog() == DialogResult.OK)
                {
                    filePath = openTransactionsCSV.FileName;
                    // Both caller tables are emptied before parsing starts, so earlier contents
                    // are lost even if the new file yields no rows.
                    ulsterCSV.Rows.Clear();
                    acctsTable.Clear();
                    // Code page 1252 is Windows Latin-1, so bytes above 127 decode to single
                    // Western European characters.
                    using (var csvParser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
                    {
                        csvParser.HasFieldsEnclosedInQuotes = true;
                        csvParser.Delimiters = new[] { "," };
                        try
                        {
                            // Read the header
                            csvParser.ReadFields();

                            // and the lines

                            while (!csvParser.EndOfData)
                            {
                                try 
                                {
                                    RowSections = csvParser.ReadFields();
                                    // Only day-first dates with slash or dash separators are
                                    // accepted; a line whose column 9 fails all four patterns is
                                    // skipped without being added to errors.
                                    if (DateTime.TryParseExact(RowSections[9].Trim(), new[] { "dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy", "d-M-yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out transDate))
                                    {
                                        // Record each distinct transaction type.
                                        var narr5 = RowSections[15].Trim();
                                        if (!string.IsNullOrEmpty(narr5))
                                        {
                                            if (!warnings.Contains(narr5))
                                            {
                                                warnings.Add(narr5);
                                            }
                                        }

                                        row = ulsterCSV.NewRow();
                                        // Example: the third row sharing a date leaves the counter
                                        // at 3, giving that row the suffix "003".
                                        if (dupeDates.ContainsKey(transDate))
                                        {
                                            dupeDates[transDate] += 1;
                                        }
                                        else
                                        {
                                            dupeDates.Add(transDate, 1);
                                        }

                                        // Retrieve data from CSV
                                        row["Date"] = transDate;
                                        row["Currency"] = RowSections[4].Trim();
                                        row["Account"] = RowSections[1].Trim().ToString();
                                        // The Debit field is used when it is non-blank, otherwise
                                        // the Credit field, so a line with both filled keeps only
                                        // the debit value.
                                        string amtField = string.IsNullOrEmpty(RowSections[16].Trim()) ? RowSections[17].Trim() : RowSections[16].Trim();
                                        // NumberStyles.Any with en-GB accepts a currency symbol,
                                        // thousands separators and parentheses, e.g. "-1,234.50"
                                        // parses as -1234.50. A value that fails to parse throws
                                        // and is caught by the per-line catch below, so that
                                        // line is dropped and reported.
                                        row["Amount"] = decimal.Parse(amtField, NumberStyles.Any, (IFormatProvider)new CultureInfo("en-GB"));
                                        // The type follows only the parsed sign: a negative amount
                                        // is DEBIT, and zero or positive is CREDIT.
                                        row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]).CompareTo(0m) < 0 ? "DEBIT" : "CREDIT";
                                        row["Memo"] = RowSections[10].Trim().ToString();
                                        row["Payee"] = RowSections[11].Trim().ToString();
                                        // FITID is the eight-digit yyyyMMdd date plus the per-date
                                        // counter padded to three digits; counts above 999 simply
                                        // grow longer.
                                        row["FITID"] = "FITID" + Strings.Format(transDate, "yyyyMMdd") + dupeDates[transDate].ToString("D3");
                                        ulsterCSV.Rows.Add(row);
                                    }
                                }
                                // Malformed lines are collected and reported
                                catch (MalformedLineException caught) {
                                    errors.Add(caught.Message);
                                }
                                catch (Exception nothing)
                                {
                                    // For other failures, such as a line with too few fields or an
                                    // unparseable amount, the raw fields are joined back with
                                    // commas so the message shows that line.
                                    errors.Add(RowSections != null ? string.Join(",", RowSections) : nothing.Message);
                                }
                                ;
                            }

                        }

                        // Malformed lines are collected and reported
                        catch (MalformedLineException caught) {
                            errors.Add(caught.Message);
                        }
                        catch (Exception nothing)
                        {
                        }
                    }

                    var warningsList = string.Join("\r\n", warnings);
                    if (ulsterCSV.Rows.Count > 0)
                    {

                        // Generate a list of transaction currencies.
                        var transRows = ulsterCSV.Rows.Cast<object>().Select(x => (DataRow)x);
                        var currencies = transRows.Where(x => !Information.IsDBNull(x["Currency"])).Select(x => Conversions.ToString(x["Currency"])).Distinct().ToArray();
                        // One distinct currency is copied to the caller's grid cell; no currencies
                        // or several both fall back to "GBP".
                        priCurField.Value = currencies.Count() == 1 ? currencies.First() : "GBP";
                        currencyField = currencies.Count() == 1 ? currencies.First() : "GBP";
                        var ulsterCSVrows = ulsterCSV.Rows.Cast<object>().Select(x => (DataRow)x);
                        var transactionAccts = ulsterCSVrows.Select(x => Conversions.ToString(x["Account"])).Distinct().ToArray();

                        // Create account entries
                        for (int i = 0, loopTo = transactionAccts.Length - 1; i <= loopTo; i++)
                        {
                            var acct = transactionAccts[i];
                            newRow = acctsTable.NewRow();
                            // Values must follow the accounts table's column order: number, name,
                            // type, currency, balance, and a constant 1. The balance is the sum of
                            // that account's amounts, e.g. -10.50 and 25.00 give 14.5, found by
                            // rescanning every transaction for each account.
                            newRow.ItemArray = new object[] { acct, acct, "Current / Checking", currencyField, ulsterCSV.Rows.Cast<object>().Select(x => (DataRow)x).Where(x => x["Account"].Equals(acct)).Sum(x => Conversions.ToDouble(x["Amount"])), 1 };
                            acctsTable.Rows.Add(newRow);
                        }

                        // This orders only the DefaultView; the Rows collection keeps file order.
                        ulsterCSV.DefaultView.Sort = "Date, FITID ASC";
                        List<DateTime> dateRange;
                        var currsUsed = ((ulsterCSVrows.Select(x => x).Where(x => !Information.IsDBNull(x["Currency"]))).Select(x => Conversions.ToString(x["Currency"]))).ToList().Distinct();
                        // The column at index 1 of each row is converted to a date and sorted
                        // ascending, so the first and last items give startDate and endDate.
                        dateRange = ulsterCSVrows.Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
                        progress.Text = "Ready ...";
                        // Parse errors are reported only when at least one row loaded; if none
                        // loaded, null is returned with no message.
                        if (errors.Count > 0) {
                            MessageBox.Show($"The following lines were incorrectly formated and were not loaded: {"\r\n\r\n"}{string.Join("\r\n", errors.ToArray())}", "Transaction format error.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            errors.Clear();
                        }

                        var data = new Dictionary<string, object>();
                        data.Add("startDate", dateRange.First());
                        data.Add("endDate", dateRange.Last());
                        data.Add("acType", "CR");
                        // True when the loaded rows contain more than one distinct currency.
                        data.Add("multiCurrency", currsUsed.Count() > 1);
                        data.Add("accountNumber", null);
                        returnData = data;
                    }
                    else
                    {
                        returnData = null;
                    }
                }

                else
                {
                    returnData = null;
                }
            }
                
            return returnData;
        }

        // Get button for banks tab
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // args must contain "version", which is stored as a string in Tag; with AutoSize off,
            // the 140 by 35 size stays fixed whatever the text.
            return new ToolStripButton()
            {
                Text = "Ulsterbank (UK)",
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
