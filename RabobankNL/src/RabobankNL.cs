/*
 * Imports a Rabobank CSV/TXT export that the user picks into the caller's transaction table, and
 * fills the caller's accounts table and balances dictionary, all passed in through the args
 * dictionary. GetButton builds the toolbar button. LoadFile shows a file dialog and decides from
 * the opening record whether the file uses the newer column layout or the older one. It then turns
 * each dated line into a row with a per-day FITID. After parsing it adds one account row per
 * distinct account and returns a summary with the date range and currency information, or null
 * when nothing was loaded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Text.RegularExpressions;
using System.Globalization;

namespace RabobankNL
{

    public class RabobankNL : IBasicInterface
    {
        public bool ownDialog;
        public RabobankNL() : base()
        {
            ownDialog = true;
        }

        /// <summary>
        /// The caller's "version" value is kept as a string in Tag. AutoSize is off, so the button
        /// stays at the fixed 140x35 size.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "Rabobank (NL)",
                DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
                ImageScaling = ToolStripItemImageScaling.SizeToFit,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };
        }

        /// <summary>
        /// Reads its inputs by key from args, so a missing key throws KeyNotFoundException and a
        /// value of the wrong type throws InvalidCastException before any dialog opens. The table,
        /// accounts and balances objects are changed in place.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            var table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]); ;
            var priCur = (DataGridViewComboBoxCell)args["priCur"];
            var dateFormat = Conversions.ToString(args["dateFormat"]);
            var accounts = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            // Shared with the caller and never cleared here, so entries from an earlier load
            // remain unless this file overwrites them.
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
            var payee = (from x in ((DataTable)args["payeeTable"]).Rows.Cast<Object>() select Conversions.ToString(((DataRow)x)["NAME"]));

            DataRow row = default;
            DataRow accountRow = null;
            string[] fields = null;
            var trDate = DateTime.MinValue;
            // Counts rows per transaction date and feeds the three-digit suffix of each FITID.
            var fitidCounter = new Dictionary<DateTime, int>();
            bool newFormat = false;
            var skippedLines = new List<string>();

            // Header names in the column order of the newer layout. The parser relies on these
            // positions: 0 account, 1 currency, 4 date, 6 amount, 7 balance after the transaction,
            // 9 counterparty name, 15 transaction reference, 19 first description line.
            var cols = new string[]{
                "IBAN/BBAN",
                "Munt",
                "BIC",
                "Volgnr",
                "Datum",
                "Rentedatum",
                "Bedrag",
                "Saldo na trn",
                "Tegenrekening IBAN/BBAN",
                "Naam tegenpartij",
                "Naam uiteindelijke partij",
                "Naam initiërende partij",
                "BIC tegenpartij",
                "Code",
                "Batch ID",
                "Transactiereferentie",
                "Machtigingskenmerk",
                "Incassant ID",
                "Betalingskenmerk",
                "Omschrijving-1",
                "Omschrijving-2",
                "Omschrijving-3",
                "Reden retour",
                "Oorspr bedrag",
                "Oorspr munt",
                "Koers"
            };

            var openFileDialog1 = new OpenFileDialog();
            openFileDialog1.Title = "Select Rabobank file";
            openFileDialog1.Filter = "Rabobank txt/csv Files (*.csv, *.txt)|*.csv;*.txt;";

            using (var openFileDialog = openFileDialog1)
            {
                if (openFileDialog.ShowDialog() == DialogResult.OK)
                {
                    // Both tables are cleared only after the user confirms a file. Cancelling
                    // returns null.
                    table.Rows.Clear();
                    accounts.Clear();
                    filePath = openFileDialog.FileName;

                    // Reads the file as code page 1252, with comma delimiters and quoted fields,
                    // so commas inside quotes (such as decimal commas) stay within one field.
                    using (var MyReader = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
                    {
                        MyReader.HasFieldsEnclosedInQuotes = true;
                        MyReader.Delimiters = new[] { "," };
                        while (!MyReader.EndOfData)
                        {
                            try
                            {
                                fields = MyReader.ReadFields();
                                
                                var count = cols.Intersect(fields).Count();

                                // LineNumber is the number of the next line to read, so this test
                                // covers only the opening record or records. newFormat becomes
                                // true when every field of that record is one of the known header
                                // names.
                                if (!newFormat && MyReader.LineNumber <= 2d)
                                {
                                    newFormat = cols.Intersect(fields).Count() == fields.Count();
                                }

                                // Any line whose date field does not parse is skipped without a
                                // message. This includes the header row itself. The date is read
                                // from column 4 as yyyy-MM-dd in the new layout, or from column 2
                                // as yyyyMMdd in the old one.
                                if (DateTime.TryParseExact(fields[newFormat ? 4 : 2].Trim(), newFormat ? "yyyy-MM-dd" : "yyyyMMdd", null, DateTimeStyles.None, out trDate))
                                {
                                    row = table.NewRow();
                                    if (fitidCounter.ContainsKey(trDate))
                                    {
                                        // Checked arithmetic throws on overflow. That exception is
                                        // caught below and the line is dropped.
                                        fitidCounter[trDate] = checked(fitidCounter[trDate] + 1);
                                    }
                                    else
                                    {
                                        fitidCounter.Add(trDate, 1);
                                    }
                                    row["Date"] = trDate;
                                    row["Currency"] = fields[1].Trim();
                                    row["Account"] = fields[0].Trim();
                                    // The new layout uses a decimal comma and is parsed as de-DE.
                                    // The old layout uses a decimal point and is parsed as en-US.
                                    // For example, "-12,50" in the new layout gives -12.50; an
                                    // old-layout "D" row is negated.
                                    row["Amount"] = decimal.Parse(fields[newFormat ? 6 : 4].Trim(), NumberStyles.Any, new CultureInfo(newFormat ? "de-DE" : "en-US")) * (!newFormat && fields[3] == "D" ? -1 : 1);
                                    // In the new layout the type follows the sign of the amount.
                                    // In the old layout column 3 decides: "D" gives DEBIT and any
                                    // other value gives CREDIT.
                                    row["TRNTYPE"] = newFormat ? (Conversions.ToDecimal(row["Amount"]) < 0m ? "DEBIT" : "CREDIT") : Operators.CompareString(fields[3], "D", false) == 0 ? "DEBIT" : "CREDIT";
                                    if (newFormat)
                                    {
                                        // Optional columns are read only when the line is long
                                        // enough, so short lines leave Reference, Payee or Memo as
                                        // DBNull. The Regex collapses runs of two or more spaces
                                        // into one.
                                        if (fields.Count() >= 16) row["Reference"] = fields[15].Trim();
                                        if (fields.Count() >= 10) row["Payee"] = Regex.Replace(fields[9].Trim(), " {2,}", " ");
                                        if (fields.Count() >= 20) row["Memo"] = Regex.Replace(fields[19].Trim(), " {2,}", " ");
                                    }
                                    else
                                    {
                                        // In the old layout an empty column 6 means the payee
                                        // comes from column 10 and the memo from column 11.
                                        // Otherwise the payee is column 6 and the memo is column
                                        // 10.
                                        if (String.IsNullOrEmpty(fields[6].Trim()))
                                        {
                                            row["Payee"] = Regex.Replace(fields[10].Trim(), " {2,}", " ");
                                            row["Memo"] = Regex.Replace(fields[11].Trim(), " {2,}", " ");
                                        }
                                        else
                                        {
                                            row["Payee"] = Regex.Replace(fields[6].Trim(), " {2,}", " ");
                                            row["Memo"] = Regex.Replace(fields[10].Trim(), " {2,}", " ");
                                        }
                                        if (!String.IsNullOrEmpty(fields[16].Trim()))
                                        {
                                            row["Reference"] = fields[16].Trim();
                                        }
                                        // A non-empty column 18 marks a direct debit. Any
                                        // reference already set is appended to the memo after " -
                                        // " (or becomes the memo if the memo is DBNull), and
                                        // column 18 then replaces the reference.
                                        if (!String.IsNullOrEmpty(fields[18].Trim()))
                                        {
                                            row["TRNTYPE"] = "DIRECTDEBIT";
                                            if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(row["Reference"])))
                                            {
                                                row["Memo"] = Information.IsDBNull(RuntimeHelpers.GetObjectValue(row["Memo"])) ? Conversions.ToString(row["Reference"]) : String.Join(" - ", new string[] { Conversions.ToString(row["Memo"]), Conversions.ToString(row["Reference"]) });
                                            }
                                            row["Reference"] = fields[18].Trim();
                                        }
                                    }

                                    // The last line read for an account wins, so its balance is
                                    // treated as the closing balance. The old layout has no
                                    // balance column (column 7 is the booking date), so it gives 0.
                                    if (balances.ContainsKey(Conversions.ToString(row["Account"])))
                                    {
                                        balances[Conversions.ToString(row["Account"])] = newFormat ? Double.Parse(fields[7].Trim(), new CultureInfo("de-DE")) : 0;
                                    }
                                    else
                                    {
                                        balances.Add(Conversions.ToString(row["Account"]), newFormat ? Double.Parse(fields[7].Trim(), new CultureInfo("de-DE")) : 0);
                                    }
                                    // The FITID is built from the date and a zero-padded per-day
                                    // count. For example, the third row on the same day gets
                                    // "FITID" plus the yyyyMMdd date plus "003".
                                    row["FITID"] = "FITID" + Strings.Format(trDate, "yyyyMMdd") + fitidCounter[trDate].ToString("D3");
                                    table.Rows.Add(row);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Only delimiter parse failures are collected for the message.
                                // Every other exception drops its line without any note.
                                ProjectData.SetProjectError(ex);
                                var ex2 = ex;
                                if (ex2.Message.Contains("cannot be parsed using the current Delimiters"))
                                {
                                    skippedLines.Add(ex2.Message);
                                }
                                ProjectData.ClearProjectError();
                            }
                        }
                    }
                }
                else
                {
                    return null;
                }
            }

            // With no loaded rows the method returns null, even when a file was chosen, and the
            // tables have already been cleared.
            if (table.Rows.Count > 0)
            {
                priCur.Value = "EUR";

                // Adds one accounts row per distinct account value. An empty account becomes the
                // fixed number shown, and its balance is forced to 0.00 instead of being looked
                // up.
                foreach (string accountNumber in (from x in table.Rows.Cast<Object>() select (DataRow)x).Select(x => Conversions.ToString(x["Account"])).Distinct())
                {
                    var aNumber = accountNumber;
                    aNumber = String.IsNullOrEmpty(aNumber) ? "1234567890" : aNumber;
                    accountRow = accounts.NewRow();
                    // The six values follow the accounts table's column order: number twice,
                    // account type, currency, the balance formatted with "N2" in the current
                    // culture, and 1.
                    accountRow.ItemArray = new object[]
                    {
                        aNumber,
                        aNumber,
                        "Current / Checking",
                        "EUR",
                        (aNumber.Equals("1234567890") ? 0.ToString("N2") : balances[aNumber].ToString("N2")),
                        1
                    };
                    accounts.Rows.Add(accountRow);
                }

                // This orders only the default view by date and then FITID. table.Rows keeps the
                // order in which the lines were read.
                table.DefaultView.Sort = "Date, FITID ASC";
                // Only currencies that are not DBNull count. multiCurrency below is true when more
                // than one distinct code appears.
                var cNames = (
                       from x in table.Rows.Cast<Object>()
                       select (DataRow)x into x
                       where !Information.IsDBNull(x["Currency"])
                       select Conversions.ToString(x["Currency"])
                   ).ToList();


                // Uses the column at ordinal 1 of each row. Sorting lets First and Last give the
                // earliest and latest values for startDate and endDate.
                var allDates = (
                        from x in table.Rows.Cast<Object>()
                        select Conversions.ToDate(((DataRow)x)[1]) into q
                        orderby q
                        select q
                    ).ToList();
                progress.Text = "Ready ...";

                // Lists the collected parse messages one per line, after a blank line. The same
                // report is shown in the branch where nothing was loaded.
                if (skippedLines.Count > 0)
                {
                    MessageBox.Show(string.Format("The following lines were incorrectly formated and were not loaded: {0}{1}", "\r\n\r\n", string.Join("\r\n", skippedLines.ToArray())), "Transaction format error.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    skippedLines.Clear();
                }

                // acType is always "CR" and accountNumber is null. Account details go only through
                // the accounts table and the balances dictionary.
                return new Dictionary<string, object>() {
                    {
                        "startDate",
                        allDates.First()
                    },
                    {
                        "endDate",
                        allDates.Last()
                    },
                    {
                        "acType",
                        "CR"
                    },
                    {
                        "multiCurrency",
                        cNames.Distinct().Count() > 1
                    },
                    { "accountNumber", null}
                };

            }
            else
            {
                if (skippedLines.Count > 0)
                {
                    MessageBox.Show(string.Format("The following lines were incorrectly formated and were not loaded: {0}{1}", "\r\n\r\n", string.Join("\r\n", skippedLines.ToArray())), "Transaction format error.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    skippedLines.Clear();
                }
                return null;
            }
        }
    }

}
