/*
 * Imports a Banco Inter S.A. CSV bank statement, chosen by the user in a file dialog, into tables
 * the caller supplies. LoadFile takes every input and output through an args dictionary. It fills
 * the transaction table and the account table, updates the shared balances dictionary, and returns
 * a summary of dates and account data. It returns null when the dialog is cancelled or no
 * transaction was added. GetButton builds the toolbar entry that presents this importer.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Data;
using System.Text;
using Microsoft.VisualBasic.FileIO;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace BancoInterSA
{
    public class BancoInterSA : IBasicInterface
    {
        /// <summary>
        /// Set to true by the constructor and never changed in this class.
        /// </summary>
        public bool ownDialog;

        public BancoInterSA()
        {
            ownDialog = true;
        }

        public Dictionary<string, System.Object> LoadFile(Dictionary<string, System.Object> args)
        {
            // Stays null unless at least one transaction row is added to the table.
            var output = default(Dictionary<string, System.Object>);
            var dt = (DataTable)args["table"];
            var filePath = Conversions.ToString(args["filePath"]);
            var currency = Conversions.ToString(args["currency"]);
            var priCur = (DataGridViewComboBoxCell)args["priCur"];
            var dateFormat = Conversions.ToString(args["dateFormat"]);
            var acList = (DataTable)args["accounts"];
            var defAccount = Conversions.ToString(args["defAccount"]);
            var progress = (ToolStripStatusLabel)args["progress"];
            var balances = (Dictionary<string, double>)args["balances"];
            var payees = ((DataTable)args["payeeTable"]).Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow)x)["NAME"]));
            DataRow tran = null, aRow = null;
            var FITIDList = new Dictionary<DateTime, int>();

            // A blank account or currency falls back to a fixed default, and a later "Conta" row
            // in the file can still replace the account.
            if (string.IsNullOrEmpty(defAccount.Trim()))
                defAccount = "1234567890";
            if (string.IsNullOrEmpty(currency.Trim()))
                currency = "BRL";

            // Amounts and balances are parsed in pt-BR number format, so a field written as
            // -1.234,56 becomes -1234.56.
            var culture = new System.Globalization.CultureInfo("pt-BR");
            var v = 0;

            using (var dialog = new OpenFileDialog { Title = "Select Banco Inter S.A file", Filter = "CSV Files (*.csv,)|*.csv;" })
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    // Both tables are emptied only after the user confirms a file, so cancelling
                    // leaves the earlier data in place.
                    acList.Clear();
                    dt.Rows.Clear();

                    filePath = dialog.FileName;
                    var fileData = default(string[]);
                    var tempDate = default(DateTime);
                    if (filePath.ToLower().EndsWith(".csv"))
                    {
                        // Reads the file as Windows-1252 text, split on semicolons, with fields
                        // that may be quoted.
                        using (TextFieldParser parser = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
                        {
                            parser.HasFieldsEnclosedInQuotes = true;
                            parser.Delimiters = new string[] { ";" };

                            while (!(parser.EndOfData))
                            {
                                try
                                {
                                    fileData = parser.ReadFields();
                                    // Only rows whose first field parses as a d/M/yyyy date become
                                    // transactions. A row starting with "Conta" sets the account,
                                    // and all other rows are ignored.
                                    if (DateTime.TryParseExact(fileData[0].Trim(), "d/M/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out tempDate))
                                    {
                                        // Counts the rows seen for each date so that each row gets
                                        // its own sequence number in the FITID.
                                        if (FITIDList.ContainsKey(tempDate))
                                            FITIDList[tempDate] += 1;
                                        else
                                            FITIDList.Add(tempDate, 1);
                                        // The description is split at its last space: the text
                                        // before it becomes Memo and the last word becomes Payee.
                                        // With no space, v is -1, Substring throws and the catch
                                        // skips the row.
                                        v = fileData[1].Trim().LastIndexOf(" ");

                                        tran = dt.NewRow();
                                        tran["Date"] = tempDate;
                                        tran["Memo"] = fileData[1].Trim().Substring(0, v).Trim();
                                        tran["Payee"] = fileData[1].Trim().Substring(v).Trim();
                                        tran["Amount"] = double.Parse(fileData[2].Trim(), culture);
                                        tran["TRNTYPE"] = Conversions.ToDouble(tran["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                                        tran["Account"] = defAccount;
                                        tran["Currency"] = currency;
                                        // The FITID is the date as yyyyMMdd plus that day's row
                                        // count padded to three digits, so the second row of a day
                                        // ends in 002.
                                        tran["FITID"] = "FITID" + Strings.Format(tempDate, "yyyyMMdd") + FITIDList[tempDate].ToString("D3");

                                        // The fourth field is a running balance, and each parsed
                                        // row overwrites it, so the last row read sets the
                                        // account's balance.
                                        if (balances.ContainsKey(defAccount))
                                            balances[defAccount] = double.Parse(fileData[3].Trim(), culture);
                                        else
                                            balances.Add(defAccount, double.Parse(fileData[3].Trim(), culture));
                                        // Zero-amount rows are dropped, but they have already
                                        // advanced the day's counter and updated the balance.
                                        if (Conversions.ToDouble(tran["Amount"]) != 0)
                                            dt.Rows.Add(tran);
                                    }
                                    else if (fileData[0].Trim().Equals("Conta"))
                                        defAccount = fileData[1].Trim();
                                }
                                catch (Exception ex)
                                {
                                }
                            }
                        }
                    }

                    // When no transaction was imported, the method returns null instead of an
                    // empty summary.
                    if (dt.Rows.Count > 0)
                    {
                        aRow = acList.NewRow();
                        // The account table gets one row for the final account number, with its
                        // last balance formatted as N2 in the current culture.
                        aRow.ItemArray = new object[] { defAccount, defAccount, "Current Account", currency, balances[defAccount].ToString("N2"), 1 };
                        acList.Rows.Add(aRow);
                        // This sort applies only to the DefaultView, so Rows stay in file order.
                        dt.DefaultView.Sort = "Date, FITID ASC";
                        var cur = dt.Rows.Cast<object>().Select(x => (DataRow)x).Where(x => !Information.IsDBNull(x["Currency"])).Select(x => Conversions.ToString(x["Currency"])).ToList().Distinct();
                        // The start and end dates come from the table's second column sorted
                        // ascending, so that column must hold dates.
                        var sDates = dt.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();

                        progress.Text = "Ready ...";
                        // acType "CR" and multiCurrency false are the same for every import.
                        output = new Dictionary<System.String, System.Object> { { "startDate", sDates.First() }, { "endDate", sDates.Last() }, { "acType", "CR" }, { "multiCurrency", false }, { "accountNumber", defAccount } };
                    }
                    else
                        output = null;
                }
                else
                    return null;
            }
            return output;
        }

        /// <summary>
        /// The button text is fixed, and Tag carries the caller's version string. AutoSize is off,
        /// so the button stays at 140 by 35.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton
            {
                Text = "Banco Inter S.A (BRA)",
                DisplayStyle = ToolStripItemDisplayStyle.ImageAndText,
                ImageScaling = ToolStripItemImageScaling.SizeToFit,
                Tag = Conversions.ToString(args["version"]),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false
            };
        }
    }
}
