/*
 * Imports a semicolon-separated bank account export into the caller's transaction grid and account
 * list, which arrive through the args dictionary together with the progress label and balance map.
 * Header lines keyed Saldo, IBAN and Zeitraum set the balance per currency, the account number and
 * the statement period, and each line whose first field is a date becomes a transaction row. Parse
 * failures are counted by message and shown together in one dialog after loading. The caller gets
 * back the period, account type, account number and balances, or null when no transaction was
 * read.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;
using System.Globalization;
using System.Drawing;
using Microsoft.VisualBasic;

namespace ING_DE
{
    public class ING_DE : IBasicInterface
    {
        /// <summary>
        /// Both tables are cleared and refilled, and balances is filled in place, so the caller's
        /// dictionary receives new entries even when null is returned.
        /// </summary>
        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable tblDataGridMain = (DataTable)args["table"];
            string filePath = args["filePath"].ToString();
            string defCurrency = args["currency"].ToString();
            DataTable accListTable = (DataTable)args["accounts"];
            string defAccount = args["defAccount"].ToString();
            ToolStripStatusLabel tsProgressLabel = (ToolStripStatusLabel)args["progress"];
            Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];

            // German number format, so "1.234,56" parses as 1234.56 for both balances and amounts.
            CultureInfo elCi = new CultureInfo("de-DE");
            DataRow dRow = null;
            string[] parts = null;
            DateTime tempDate = default;
            // Counts rows per booking date, so each day's FITIDs are numbered 001, 002 and so on.
            Dictionary<DateTime, int> fitidDict = new Dictionary<DateTime, int>();

            Dictionary<string, int> errors = new Dictionary<string, int>();

            // Lists each distinct exception message once, with the number of times it occurred.
            void ReportErrors()
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                Array.ForEach(errors.Keys.ToArray(), x => sb.Append(x + " (" + errors[x] + ")\r\n"));
                MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                sb.Length = 0;
            }

            tblDataGridMain.Rows.Clear();
            accListTable.Rows.Clear();

            List<DateTime> dtRange = new List<DateTime>();

            // Latin-1 decoding keeps umlauts, such as the Ü in Überweisung, comparable with the
            // string literals below.
            using (TextFieldParser parser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding("iso-8859-1")))
            {
                parser.HasFieldsEnclosedInQuotes = true;
                parser.Delimiters = new string[] { ";" };

                while (!parser.EndOfData)
                {
                    try
                    {
                        parts = parser.ReadFields();

                        // Skips lines whose first field is blank or that have only one field.
                        if (string.IsNullOrEmpty(parts[0].Trim()) || parts.Length <= 1) continue;
                            
                        if (parts[0].Trim().Equals("Saldo") || parts[0].Trim().Equals("IBAN") || parts[0].Trim().Equals("Zeitraum"))
                        {
                            try
                            {
                                switch (parts[0].Trim())
                                {
                                    case "Saldo":
                                        // Add throws on a second Saldo line for the same currency;
                                        // the catch counts that error, and defCurrency keeps its
                                        // earlier value.
                                        balances.Add(parts[2].Trim(), double.Parse(parts[1].Trim(), elCi));
                                        defCurrency = parts[2].Trim();
                                        break;

                                    case "IBAN":
                                        // Spaces are removed and only the last ten characters are
                                        // kept, so input shorter than ten characters throws and is
                                        // counted as an error. Rows read before this line carry
                                        // the account passed in by the caller.
                                        defAccount = parts[1].Trim().Replace(" ", null).Substring(parts[1].Trim().Replace(" ", null).Length - 10);
                                        break;

                                    case "Zeitraum":
                                        // The period is split on '-' and stored end first, then
                                        // start, which is why startDate is taken from Last and
                                        // endDate from First.
                                        string[] dates = parts[1].Trim().Split('-');
                                        dtRange.AddRange(new DateTime[]{
                                            DateTime.ParseExact(dates[1].Trim(), "d.M.yyyy", null),
                                            DateTime.ParseExact(dates[0].Trim(), "d.M.yyyy", null) });                                         
                                        break;
                                }
                            }
                            catch (Exception ex)
                            {
                                if (!errors.ContainsKey(ex.Message)) errors.Add(ex.Message, 1);
                                else errors[ex.Message]++;
                            }
                            // Header lines never become transactions, even when their value failed
                            // to parse.
                            continue;
                        }
                        else if (DateTime.TryParseExact(parts[0].Trim(), new string[]{ "dd.MM.yyyy", "d.M.yyyy" }, null, DateTimeStyles.None, out tempDate))
                        {
                            dRow = tblDataGridMain.NewRow();
                            dRow["Date"] = tempDate;
                            // A date line with fewer than nine fields throws here and is counted,
                            // not added.
                            dRow["Amount"] = decimal.Parse(parts[7].Trim(), elCi);
                            dRow["Payee"] = parts[2].Trim();
                            dRow["Memo"] = parts[4].Trim();
                            // A currency is used only when it has exactly three characters;
                            // otherwise the latest Saldo currency, or the caller's default, is
                            // used.
                            dRow["Currency"] = parts[8].Trim().Length == 3 ? parts[8].Trim() : defCurrency;

                            // The transfer and standing-order texts map to fixed types; any other
                            // row is CREDIT when positive and DEBIT when zero or negative.
                            dRow["TRNTYPE"] = parts[3].Trim().Equals("Überweisung") ? "XFER" :
                                parts[3].Trim().Equals("Dauerauftrag / Terminueberweisung") ? "REPEATPMT" : Convert.ToDecimal(dRow["Amount"]) > 0 ? "CREDIT" : "DEBIT";                         

                            if (fitidDict.ContainsKey(tempDate)) fitidDict[tempDate]++;
                            else fitidDict.Add(tempDate, 1);

                            // The second row on a day becomes "FITID" + the day as yyyyMMdd +
                            // "002", which keeps IDs unique within one file.
                            dRow["FITID"] = "FITID" + Strings.Format(tempDate, "yyyyMMdd") + fitidDict[tempDate].ToString("D3");
                            dRow["Account"] = defAccount;

                            tblDataGridMain.Rows.Add(dRow);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (!errors.ContainsKey(ex.Message)) errors.Add(ex.Message, 1);
                        else errors[ex.Message]++;
                        continue;
                    }
                }
            }

            // Only the status label reports this case, and errors collected so far are not shown.
            if (tblDataGridMain.Rows.Count == 0)
            {
                tsProgressLabel.Text = "ERROR: File does not contain any transactions.";
                return null;
            }

            // Only the default view is sorted; the rows themselves stay in file order.
            tblDataGridMain.DefaultView.Sort = "Date, FITID ASC";

            DataRow accRow = accListTable.NewRow();
            // The account number serves as both id and name, and the balance is looked up by the
            // currency last set.
            accRow.ItemArray = new object[] { defAccount, defAccount, "Current / Checking", defCurrency, balances[defCurrency] };
            accListTable.Rows.Add(accRow);

            tsProgressLabel.Text = "Ready ...";

            if (errors.Count > 0) ReportErrors();

            // When no period line was read, the range falls back to the transaction dates.
            if (dtRange.Count == 0)
            {
                List<DateTime> txDates = tblDataGridMain.Rows.Cast<DataRow>().Select(r => (DateTime)r["Date"]).ToList();
                dtRange.AddRange(new DateTime[] { txDates.Max(), txDates.Min() });
            }
            // The SA type and multiCurrency false are returned whatever the file contains.
            return new Dictionary<string, object>()
            {
                { "startDate", dtRange.Last() },
                { "endDate", dtRange.First() },
                { "acType", "SA"},
                { "multiCurrency", false },
                { "accountNumber",  defAccount },
                { "balances", balances }
            };
        }

        /// <summary>
        /// Builds a fixed-size text button and stores the caller's version string in Tag.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "ING (DE)",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = args["version"].ToString(),
                Size = new Size(140, 35),
                AutoSize = false,
                ForeColor = Color.Transparent,
                AutoToolTip = false,
            };
        }
    }
}
