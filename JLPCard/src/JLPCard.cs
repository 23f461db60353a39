using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;


namespace JLPCard
{
    /// <summary>
    /// Plugin for the host's statement loader; the host calls GetButton to show an entry and
    /// LoadFile to parse a chosen CSV into the tables it passes in.
    /// </summary>
    public class JLPCard : IBasicInterface
    {
        /// <summary>
        /// Three-letter ISO region codes filled before each load; a payee country is kept only when
        /// it is in this list, otherwise the current UI region is used.
        /// </summary>
        private List<string> ctryCodes;

        public JLPCard()
        {
            ctryCodes = new List<string>();
        }

        /// <summary>
        /// Expects args to hold a "version" key; it is stored in the button Tag.
        /// </summary>
        public System.Windows.Forms.ToolStripButton GetButton(Dictionary<string, object> args)
        {
            // Display button in format "[Institution Name] Card" and the version of this program that is obtained from the arguments.

            return new ToolStripButton()
            {
                Text = @"John Lewis Card (UK)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false,
            };
        }

        /// <summary>
        /// Expects args keys table, filePath, currency, accounts, defAccount, progress and
        /// payeeTable. Clears the transaction and account tables, fills them from the file and
        /// returns the date range, or null when no transaction row was added.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var errors = new Dictionary<string, int>();

            // Load table from arguments.
            var table = (DataTable)args["table"];

            // Get file path from args.
            string filePath = Conversions.ToString(args["filePath"]);

            // Get Currency from args.
            string currency = Conversions.ToString(args["currency"]);

            // Get Accounts table from args.
            var accounts = (DataTable)args["accounts"];

            // Get default account number from args.
            string defaultAccount = Conversions.ToString(args["defAccount"]);

            // Get progress bar control from args.
            var progress = (ToolStripStatusLabel)args["progress"];

            // Create a dictionary to hold unique FITID's.
            var dupFITID = new Dictionary<DateTime, int>();

            // Get Payee table from args.
            var payeeTable = (DataTable)args["payeeTable"];

            // Both tables are emptied first, so a load replaces rather than appends.
            table.Rows.Clear();
            accounts.Rows.Clear();

            // Create an array for Columns per row.
            string[] columns;

            // Create a object to hold rows in Data Table.
            DataRow newRow = null;

            // Create date variable to hold start of date range.
            DateTime sDate = DateTime.MinValue;

            // Create date variable to hold end of date range.
            DateTime endDate = DateTime.MinValue;

            // Create date variable to hold transaction date.
            DateTime tranDate = DateTime.MinValue;

            // Create boolean variable to check if start and end date were found in file.
            bool datesFound = false;
            errors = new Dictionary<string, int>();

            // Fixed account id used for the single account row this load adds.
            string accountId = "1234567890";

            string firstLine = null;
            var payees = new List<string>();

            decimal endBalance = default;

            var filters = new List<string>();
            // ctryCodes is set to null at the end of a load, so it is rebuilt here on every call.
            GetCountriesByIso3166();

            // Open file.
            using (var csvParser = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
            {
                // Set field delimeters to commas.
                csvParser.HasFieldsEnclosedInQuotes = true;
                // With quoted fields honoured, a comma inside a quoted description does not split
                // the field.
                csvParser.Delimiters = new[] { "," };

                // Create required columns, including extra columns for flags (if present).
                var requiredCols = new[] { "Date processed", "Description", "Amount" };

                // Loop through file until end is reached.
                while (!csvParser.EndOfData)
                {
                    // Read all columns into an array variable and split it using the delimeter.
                    try
                    {
                        // If first column contains only required column headings, then it is the first line.
                        if (csvParser.LineNumber == 1L)
                        {
                            // The header line is consumed whole here, so the ReadFields call below
                            // starts on the second line.
                            columns = new[] { csvParser.ReadLine() };

                            // Check if either column requirements are present in the first Row.
                            if (Enumerable.Intersect(new[] { "Date,Description,Amount", "Date,Description,Amount(GBP)" }, new[] { columns[0].Trim() }).Count() > 0)
                            {
                                firstLine = "T";
                            }

                            // Determine currency is another currency e.g. Date,Description,Amount(EUR), then set the currency to that value.
                            if (columns[0].Contains("("))
                            {
                                // Takes whatever sits between the first "(" and the last ")", e.g.
                                // "Amount(EUR)" gives "EUR", and uses it as the account currency.
                                currency = Regex.Match(columns[0], @"(?<=\().*(?=\))").Value;
                            }

                            if (columns[0].Trim().Equals("Date,Description,Amount"))
                            {
                                firstLine = "T";
                            }
                        }

                        // Read single line into an array.
                        columns = csvParser.ReadFields();

                        // Test if first column is dated, which means this is a transaction line.
                        if (DateTime.TryParse(columns[0].Trim(), out tranDate)
                            || DateTime.TryParseExact(columns[0].Trim(), new[] { "dd-MMM-yyyy", "dd MMM yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out tranDate)
                            || columns[0].Trim().Equals("Pending"))
                        {
                            // Any failure on this line skips only this transaction; the loop
                            // carries on with the next line.
                            try
                            {
                                if (columns[0].Trim().Equals("Pending"))
                                {
                                    // Pending lines carry no date, so they are dated today and get
                                    // a "PEND" FITID prefix.
                                    tranDate = DateTime.Today;
                                }

                                //While loading the transaction, remove the currency symbols before parsing it:
                                var tranAmount = decimal.Parse((Versioned.IsNumeric(columns[2].Substring(0, 1)) ? columns[2] : columns[2].Substring(1)).Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));

                                // Create an object to make duplicate FITID's unique.
                                if (dupFITID.ContainsKey(tranDate))
                                {
                                    // Counts transactions per date so each FITID stays unique,
                                    // e.g. the third line on 5 March 2024 gets "FITID20240305003".
                                    dupFITID[tranDate] += 1;
                                }
                                else
                                {
                                    dupFITID.Add(tranDate, 1);
                                }

                                newRow = table.NewRow();

                                // Set transaction date.
                                newRow["Date"] = tranDate;
                                newRow["Memo"] = Regex.Replace(columns[1].Trim(), @"\s+", " ");
                                // The three-digit counter allows 999 lines per date before the
                                // suffix widens.
                                newRow["FITID"] = (columns[0].Trim().Equals("Pending") ? "PEND" : "FITID") + Strings.Format(tranDate, "yyyyMMdd") + dupFITID[tranDate].ToString("D3");

                                //Change Amount sign (Change Credits to Debits and Debits to Credits)
                                newRow["Amount"] = tranAmount * (Enumerable.Count(columns) >= 4 && string.IsNullOrEmpty(columns[3].Trim()) ? tranAmount < 0 ? 1 : -1 : 1);

                                // Three-column files list charges as positive, so positive amounts
                                // become debits unless the line reads as a payment thanking the
                                // customer.
                                if (Enumerable.Count(columns) == 3 && Conversions.ToDecimal(newRow["Amount"]) > 0)
                                {
                                    if (!(columns[1].ToLower().Contains("payment") && columns[1].ToLower().Contains("thank you")))
                                    {
                                        newRow["Amount"] = Conversions.ToDecimal(newRow["Amount"]) * decimal.MinusOne;
                                    }
                                }

                                // Set type of transaction by Amount sign.
                                newRow["TRNTYPE"] = Conversions.ToDecimal(newRow["Amount"]) > 0 ? "CREDIT" : "DEBIT";

                                // Indicate if transaction is cleared, pending or nothing.
                                newRow["cb"] = columns[0].Trim().Equals("Pending") || Information.IsNothing(firstLine) && (Enumerable.Count(columns) < 4 || (!string.IsNullOrEmpty(columns[3].Trim()) && !columns[3].Trim().Equals("CR")));

                                // Detect any new flags on transaction lines.
                                if (Enumerable.Count(columns) >= 4 && !string.IsNullOrEmpty(columns[3].Trim()) && !columns[3].Trim().Equals("CR"))
                                {
                                    // Collects flags other than "CR" so the user can be told about
                                    // them after loading.
                                    filters.Add(columns[3].Trim());
                                }

                                // Set Payee (and Reference if applicable).
                                if (columns[1].Length == 40 | columns[1].Length == 41)
                                {
                                    // Set correct column name based on Debit or Credit.
                                    try
                                    {
                                        // Debits fill Payee, credits fill Reference.
                                        string refColName = Conversions.ToDecimal(newRow["Amount"]) < 0 ? "Payee" : "Reference";

                                        newRow[refColName] = columns[1].Trim().Substring(0, 22).Trim().Replace(",", " ");

                                        // Remove symbols leading payee to gateway from gateway.
                                        if (Conversions.ToString(newRow[refColName]).Contains("*"))
                                        {
                                            // Keeps only the text after the first "*", e.g.
                                            // "PAYPAL *SHOP" becomes "SHOP".
                                            newRow[refColName] = Conversions.ToString(newRow[refColName]).Substring(Array.IndexOf(Conversions.ToString(newRow[refColName]).ToCharArray(), '*') + 1);
                                        }

                                        if (!Information.IsDBNull(refColName))
                                        {
                                            // Payees are stored as "name|place|country" but
                                            // checked here by bare name, so this test does not
                                            // find entries that are already in the list.
                                            if (!payees.Contains(Conversions.ToString(newRow[refColName])))
                                            {
                                                payees.Add(string.Join("|", Conversions.ToString(newRow[refColName]), columns[1].Trim().Substring(23, 14).Trim(), columns[1].Trim().Substring(columns[1].Trim().Length - 3)));
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Debug.WriteLine(ex);
                                    }
                                }
                                else
                                {
                                    try
                                    {
                                        // Check if there is a symbol, if yes then an extra load comment was made before the actual payee.
                                        string payee = (columns[1].Trim().ToCharArray().Contains('*') ? columns[1].Trim().Substring(Array.IndexOf(columns[1].Trim().ToCharArray(), '*') + 1) : columns[1]).Trim();

                                        // Start at character position of symbol if any or at position 0 and select a certain number of characters.
                                        newRow["Payee"] = (columns[1].Contains("*") && payee.Length >= 15 ? payee.Substring(0, 15).Trim() : payee.Length >= 23 ? payee.Substring(0, 23) : payee).Trim();

                                        // Only debits with a description add a payee; these carry
                                        // no place or country.
                                        if (Conversions.ToDouble(newRow["Amount"]) < 0d && ! string.IsNullOrEmpty(columns[1].Trim()) && !payees.Contains(Conversions.ToString(newRow["Payee"])))
                                        {
                                            payees.Add(string.Join("|", Conversions.ToString(newRow["Payee"]), string.Empty, string.Empty));
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Debug.WriteLine(ex);
                                    }
                                }

                                // Make rows only were transaction amount is not 0.
                                try
                                {
                                    // Zero-amount lines are dropped, so they never reach the table
                                    // or the balance.
                                    if (Conversions.ToDecimal(newRow["Amount"]) != 0)
                                    {
                                        table.Rows.Add(newRow);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Debug.WriteLine(ex);
                                }
                            }
                            catch (Exception ex)
                            {
                                Debug.WriteLine(ex);
                            }
                        }
                        else if (columns[0].Trim().Equals("Statement Date"))
                        {
                            // Capture Statement End date.
                            try
                            {
                                endDate = DateTime.Parse(columns[1].Trim());
                            }
                            catch (Exception ex)
                            {
                                Debug.WriteLine(ex);
                            }
                        }
                        // Get statement date range if present in the file.
                        else if (columns[0].Trim().Equals("Start") && Enumerable.Count(columns) > 1 && columns[2].Trim().Equals("End"))
                        {
                            try
                            {
                                if (DateTime.TryParseExact(columns[1].Trim(), new[] { "yyyy-MM-dd" }, null, DateTimeStyles.None, out sDate) && DateTime.TryParseExact(columns[3].Trim(), new[] { "yyyy-MM-dd" }, null, DateTimeStyles.None, out endDate))
                                {
                                    datesFound = true;
                                }
                            }
                            catch (Exception ex)
                            {
                                Debug.WriteLine(ex);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Debug.WriteLine(ex);
                    }
                }
            }

            // Continue if there as any transactions in the file to load.
            if (table.Rows.Count == 0)
            {
                // Returning null here leaves the account and payee tables untouched.
                progress.Text = @"ERROR: File does not contain any transactions.";
                return null;
            }

            // Display message box of any new flags that we don't know about when parsing file.
            try
            {
                if (filters.Count > 0)
                {
                    // The two notice lines come first; Union also drops any repeated lines.
                    MessageBox.Show(string.Join("\r\n", new[] { "The following flags on transactions are not known.", "Please send file sample to: support@statement-tools.example" }.Union(filters.Distinct().ToArray())), @"Unknown transaction flags", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
            }

            // Get sum of all rows to work out Today's balance (in accounts table) so that the account balance doesn't go in reverse.
            try
            {
                // The balance is the sum of all loaded amounts, so it covers only what is in this
                // file.
                endBalance = table.Rows.Cast<DataRow>().Select(x => Conversions.ToDecimal(x["Amount"])).Sum();

                var row = accounts.NewRow();
                // Field order must match the accounts table columns; the balance is passed as
                // text.
                row.ItemArray = new object[] { accountId, accountId, "Credit Card", currency, Conversions.ToString(endBalance), 1 };
                accounts.Rows.Add(row);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
                if (errors.ContainsKey(ex.Message))
                {
                    errors[ex.Message] += 1;
                }
                else
                {
                    errors.Add(ex.Message, 1);
                }
            }

            // // Update transaction table with unique payee names while respecting a maximum of 32 characters.
            {
                if (payees.Count > 0)
                {
                    // Matches at most the first 32 characters of a name.
                    var charLimit = new Regex(".{0,32}");
                    var loc = new RegionInfo(CultureInfo.CurrentUICulture.Name);
                    foreach (var p in payees)
                    {
                        try
                        {
                            if (string.IsNullOrEmpty(p))
                            {
                                continue;
                            }

                            // Names already in the payee table are skipped, compared on the name
                            // part before the first "|".
                            string payeeName = charLimit.Match(Regex.Replace(p.Split('|').First().Trim(), @"\s+", " ")).Value.Trim();
                            if (!payeeTable.Rows.Cast<DataRow>().Select((x) => Conversions.ToString(x["NAME"])).ToList().Contains(payeeName))
                            {
                                var row = payeeTable.NewRow();
                                row["NAME"] = payeeName;
                                row["ADDR1"] = p.Split('|')[1].Trim();
                                // Falls back to the current UI region when the code from the file
                                // is empty or unknown.
                                row["COUNTRY"] = ctryCodes.Contains(p.Split('|').Last().Trim()) ? p.Split('|').Last().Trim() : loc.ThreeLetterISORegionName;

                                payeeTable.Rows.Add(row);
                            }
                        }
                        catch (Exception ex)
                        {
                            Debug.WriteLine(ex);
                            if (errors.ContainsKey(ex.Message))
                            {
                                errors[ex.Message] += 1;
                            }
                            else
                            {
                                errors.Add(ex.Message, 1);
                            }
                        }
                    }
                }
            }

            // // Sort the table by date to show oldest first.
            table.DefaultView.Sort = "Date, FITID ASC";

            // Reset label back to default.
            progress.Text = @"Ready ...";

            // Display error messages if any errors occured.
            if (errors.Count > 0)
            {
                var sb = new StringBuilder();
                Array.ForEach(errors.Keys.ToArray(), (x) =>
                {
                    sb.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n");
                });

                MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
                // Clears the builder once the message has been shown.
                sb.Length = 0;
            }

            // Get list dates to work out start and end date range in file.
            var tranDates = from row in table.Rows.Cast<DataRow>()
                let q = Conversions.ToDate(row[1])
                orderby q
                select q;
            // Frees the country list; the next call to GetCountriesByIso3166 rebuilds it.
            ctryCodes = null;
            // // Update the range dates based on below conditions for start date range.
            sDate = datesFound ? sDate : tranDates.First();

            // If the statement end is before the start, e.g. left at MinValue when no date was
            // read, the latest transaction date is used instead.
            endDate = (DateTime)(sDate.ToOADate() > endDate.ToOADate() ? tranDates.Last() : endDate);

            // Return a dictionary of start and end dates from the range in the file.
            return new Dictionary<string, object>()
            {
                {
                    "startDate",
                    sDate
                },
                {
                    "endDate",
                    endDate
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
                }
            };
        }
        /// <summary>
        /// Collects each distinct three-letter region code from the specific cultures .NET knows.
        /// </summary>
        private void GetCountriesByIso3166()
        {
            if (ctryCodes == null)
            {
                ctryCodes = new List<string>();
            }

            // Specific cultures only, as RegionInfo needs a culture tied to a region.
            CultureInfo[] cultures = CultureInfo.GetCultures(CultureTypes.SpecificCultures);
            foreach (var ci in cultures)
            {
                var ri = new RegionInfo(ci.Name);
                if (!ctryCodes.Contains(ri.ThreeLetterISORegionName))
                {
                    ctryCodes.Add(ri.ThreeLetterISORegionName);
                }
            }
        }
    }
}
