/*
 * Reads a comma-separated transaction export into a caller-supplied table, then adds one account
 * row per currency holding that currency's summed amount. LoadFile clears both the transaction and
 * account tables, turns each line whose second field parses as a date into a row, and counts
 * errors by message instead of stopping. When at least one row loads, it sorts the view, reports
 * any errors and returns the date range, account type and multi-currency flag. Otherwise it writes
 * an error to the progress label and returns null. GetButton builds the toolbar button, carrying
 * the caller's version in its Tag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic.CompilerServices;

namespace Trading212CashISA
{
    public class Trading212CashISA : IBasicInterface
    {
        public Trading212CashISA()
        {
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            DataTable dTable = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string priCur = Conversions.ToString(args["currency"]);
            DataTable accountTable = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel prog = (ToolStripStatusLabel)args["progress"];
            // Counts rows per calendar day so that generated FITIDs stay distinct within a day.
            Dictionary<DateTime, int> tCounter = new Dictionary<System.DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            dTable.Rows.Clear();
            accountTable.Rows.Clear();

            Dictionary<string, int> errors = new Dictionary<string, int>();

            string[] fields;
            DateTime cDate = DateTime.MinValue;
            DataRow dr = null;
            // The file is read as Windows code page 1252, and quoted fields may contain commas.
            using (TextFieldParser tfp = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding(1252)))
            {
                tfp.HasFieldsEnclosedInQuotes = true;
                tfp.Delimiters = new string[] { "," };

                while (!tfp.EndOfData)
                {
                    fields = tfp.ReadFields();
                    // Header and other non-transaction lines drop out here because their second
                    // field is not a date, and single-field lines are skipped before indexing.
                    if (fields.Length > 1 && DateTime.TryParse(fields[1], out cDate))
                    {
                        dr = dTable.NewRow();
                        try
                        {
                            // The short-date round trip strips the time, so transactions at
                            // different times on the same day share one counter.
                            if (tCounter.ContainsKey(Conversions.ToDate(cDate.ToShortDateString())))
                            {
                                tCounter[Conversions.ToDate(cDate.ToShortDateString())] += 1;
                            }
                            else
                            {
                                tCounter.Add(Conversions.ToDate(cDate.ToShortDateString()), 1);
                            }
                            dr["Date"] = cDate;
                            // A blank fourth field gets a generated ID: the third row of a day
                            // becomes "FITID" plus the yyyyMMdd date plus "003". The counter rises
                            // before the row is known to succeed, so a row that later fails still
                            // uses up a number.
                            dr["FITID"] =
                                string.IsNullOrEmpty(fields[3].Trim()) ?
                                "FITID" + Strings.Format(cDate, "yyyyMMdd") + tCounter[Conversions.ToDate(cDate.ToShortDateString())].ToString("000") :
                                fields[3].Trim();
                            dr["Memo"] = fields[2].Trim();
                            // A missing column or non-numeric amount throws here, and the row is
                            // not added; the catch below records the message instead.
                            dr["Amount"] = Double.Parse(fields[4].Trim());
                            // Only a positive amount is CREDIT, so a zero amount is typed DEBIT.
                            dr["TRNTYPE"] = Conversions.ToDecimal(dr["Amount"]) > 0 ? "CREDIT" : "DEBIT";
                            dr["Currency"] = fields[5].Trim();

                            dTable.Rows.Add(dr);
                        }
                        catch (Exception ex)
                        {
                            // Errors are keyed by message, so repeated failures show once with
                            // their count.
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
            if (dTable.Rows.Count == 0)
            {
                // The label separates a file whose rows all failed from one with no date-bearing
                // lines.
                prog.Text = String.Format("ERROR: {0}", errors.Count > 0 ? "Errors encountered loading file" : "File does not contain any transactions.");
                if (errors.Count > 0)
                {
                    StringBuilder eMsg = new StringBuilder();
                    Array.ForEach(errors.Keys.ToArray(), x => eMsg.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                    MessageBox.Show(eMsg.ToString(), "Errors loading file.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    eMsg.Length = 0;
                }
            }
            else
            {
                try
                {
                    // Each distinct non-null currency gets its own account row below.
                    string[] curA = (from x in dTable.Rows.Cast<DataRow>() where !Information.IsDBNull(x["Currency"]) select Conversions.ToString(x["Currency"])).Distinct().ToArray();
                    DataRow ardr;
                    for (int i = 0; i <= curA.Length - 1; i++)
                    {
                        string curn = curA[i];
                        try
                        {
                            // Total of all amounts in this currency, e.g. rows of 100 and -40 give
                            // a balance of 60.
                            decimal totAmo = dTable.Rows.Cast<DataRow>()
                                .Where(x => !Information.IsDBNull(x["Currency"]) && Conversions.ToString(x["Currency"]).Equals(curn))
                                .Select(x => Conversions.ToDecimal(x["Amount"])).Sum();
                            ardr = accountTable.NewRow();
                            // The default account is used as both of the first two values,
                            // followed by the account type, currency, total and 1.
                            ardr.ItemArray = new object[]
                            {
                            defAccount,
                            defAccount,
                            "Savings / Deposit",
                            curn,
                            totAmo,
                            1
                            };
                            accountTable.Rows.Add(ardr);
                        }
                        catch (Exception ex)
                        {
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
                catch (Exception ex)
                {
                    if (errors.ContainsKey(ex.Message))
                    {
                        errors[ex.Message] += 1;
                    }
                    else
                    {
                        errors.Add(ex.Message, 1);
                    }
                }
                // The view is ordered by date, then FITID, so same-day rows follow their generated
                // sequence.
                dTable.DefaultView.Sort = "Date, FITID ASC";
                prog.Text = "Ready ...";

                // Errors after a partial load are still shown, but the loaded rows are returned
                // anyway.
                if (errors.Count > 0)
                {
                    StringBuilder eMsg = new StringBuilder();
                    Array.ForEach(errors.Keys.ToArray(), x => eMsg.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
                    MessageBox.Show(eMsg.ToString(), "Errors loading file.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                    eMsg.Length = 0;
                }

                // Reads the second column by position rather than by name, and sorts it so First
                // and Last give the earliest and latest values. The list cannot be empty because
                // this branch needs at least one row.
                List<DateTime> dd = (from q in dTable.Rows.Cast<DataRow>().Select(x => Conversions.ToDate(x[1])) orderby q select q).ToList();

                string[] currencyArray = (from x in dTable.Rows.Cast<DataRow>()
                                          where !Information.IsDBNull(x["Currency"])
                                          select Conversions.ToString(x["Currency"])).ToList().Distinct().ToArray();


                // multiCurrency is true only when more than one distinct currency was loaded, and
                // no account number is supplied.
                return new Dictionary<string, object>
                           {
                               {"startDate", dd.First()},
                               {"endDate", dd.Last()},
                               {"acType", "SD" },
                               {"multiCurrency", currencyArray.Count() > 1 },
                               {"priCur", priCur},
                               {"accountNumber", null},
                           };
            }
            // Reached only when no transaction row was added.
            return null;
        }

        /// <summary>
        /// Builds a fixed-size, text-only button whose Tag holds the version from args; the
        /// "version" key must be present.
        /// </summary>
        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            return new ToolStripButton()
            {
                Text = "Trading 212 Cash ISA",
                DisplayStyle = ToolStripItemDisplayStyle.Text,
                Tag = Conversions.ToString(args["version"]),
                Size = new System.Drawing.Size(140, 35),
                AutoSize = false,
                ForeColor = System.Drawing.Color.Transparent,
                AutoToolTip = false
            };
        }
    }

    /// <summary>
    /// The two members any importer exposes: LoadFile takes its inputs and outputs through
    /// string-keyed dictionaries, and GetButton supplies its toolbar entry.
    /// </summary>
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
