/*
 * Imports a bank statement text file into a caller-supplied transaction table and a one-row
 * account table, and reports the statement's date range. LoadFile reads semicolon- or
 * tab-delimited lines in code page 1252 and skips any line whose first field is not a date. It
 * parses amounts and balances with pt-BR number formatting, taking the sign from a trailing C or
 * D. It numbers same-day rows to build a FITID, and counts parse errors by message, showing them
 * only when no row loads. GetButton builds the toolbar entry the host shows for this format.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Globalization;
using Microsoft.VisualBasic.FileIO;

namespace CaixaBR
{
    /// <summary>
    /// The host calls LoadFile to fill the tables passed in args; it gets back statement metadata,
    /// or null on failure.
    /// </summary>
    public interface IBasicInterface
    {
	        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
		        ToolStripButton GetButton(Dictionary<string, object> args);
    }

			/// <summary>
			/// Holds no state, so every input, including the target tables and the status label,
			/// arrives through args.
			/// </summary>
			public class Caixa : IBasicInterface
			    {
				        public Caixa() { }

					        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
						        {
							            // A missing key throws KeyNotFoundException and a wrong
							            // type throws InvalidCastException; dt must already have
							            // Date, Memo, Amount, TRNTYPE, FITID and Reference
							            // columns.
							            DataTable dt = (DataTable)args["table"];
								                string path = (string)args["filePath"];
										            string cur = (string)args["currency"];
											                DataTable accounts = (DataTable)args["accounts"];
													            string defaultAccount = (string)args["defAccount"];

														                DataRow dr;
																            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];

																	                // Counts rows per day; the running count becomes the
																	                // per-day sequence number inside each FITID.
																	                Dictionary<DateTime, int> dates = new Dictionary<DateTime, int>();
																			            // Under pt-BR the comma is the decimal separator and
																			            // the dot groups thousands, so "1.234,56" parses as
																			            // 1234.56.
																			            IFormatProvider culture = CultureInfo.CreateSpecificCulture("pt-BR");
																				                DataTable payeeTable = (DataTable)args["payeeTable"];
																						            // Keyed by exception message, so a failure repeated
																						            // on many lines is reported once with its count.
																						            Dictionary<string, int> exceptions = new Dictionary<string, int>();

																							                // Both tables are cleared up front so a reload
																							                // replaces earlier data; if the file then yields no
																							                // rows, they stay empty.
																							                dt.Rows.Clear();
																									            accounts.Rows.Clear();

																										                string[] fields;
																												            DateTime rDate;
																												            // Overwritten on every parsed line, so it ends as
																												            // the balance of the last line in file order.
																												            double balance = 0;

																													                using (TextFieldParser parser = new TextFieldParser(path, Encoding.GetEncoding(1252)))
																																        {
																																		                parser.HasFieldsEnclosedInQuotes = true;
																																				                // Either delimiter splits fields, and quoted fields
																																				                // may contain them.
																																				                parser.Delimiters = new string[] { ";", "\t" };

																																						                while (!parser.EndOfData)
																																								                {
																																											                    fields = parser.ReadFields();

																																													                        // Header, total and blank lines fail this parse and
																																													                        // are skipped without being counted as errors; day
																																													                        // and month may be written with or without slashes.
																																													                        if (DateTime.TryParseExact(fields[0].Trim(), new string[] { "d/M/yyyy", "dd/M/yyyy", "dMyyyy", "ddMyyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out rDate))
																																																	                        {
																																																					                            try
																																																							                            {
																																																									                                // The counter rises before any field is parsed, so a
																																																									                                // line that later fails still uses up a sequence
																																																									                                // number for that day.
																																																									                                if (dates.ContainsKey(rDate))
																																																											                                    dates[rDate] += 1;
																																																															                                else
																																																																				                                    dates.Add(rDate, 1);

																																																																						                                dr = dt.NewRow();
																																																																								                                dr["Date"] = rDate;
																																																																										                                // Field layout: 0 date, 1 reference, 2 memo, 3
																																																																										                                // amount, 4 balance; a short line throws
																																																																										                                // IndexOutOfRangeException, which the catch below
																																																																										                                // tallies.
																																																																										                                dr["Memo"] = fields[2].Trim();
																																																																												                                // Example: "1.234,56D" loses its suffix, parses to
																																																																												                                // 1234.56, and the D makes it -1234.56; a C or no
																																																																												                                // suffix keeps it positive.
																																																																												                                dr["Amount"] = double.Parse(fields[3].Trim().TrimEnd(new char[] { 'C', 'D' }), culture) * (fields[3].Trim().EndsWith("D") ? -1 : 1);
																																																																														                                // Zero amounts are typed CREDIT, because only a
																																																																														                                // negative amount gives DEBIT.
																																																																														                                dr["TRNTYPE"] = Convert.ToDouble(dr["Amount"]) < 0 ? "DEBIT" : "CREDIT";
																																																																																                                // The third row on a given day gets the suffix
																																																																																                                // "003"; past 999 the D3 format just prints more
																																																																																                                // digits.
																																																																																                                dr["FITID"] = string.Format("FITID{0}{1:D3}", Microsoft.VisualBasic.Strings.Format(rDate, "yyyyMMdd"), dates[rDate]);
																																																																																		                                dr["Reference"] = fields[1].Trim();

																																																																																				                                // A bad or missing balance throws here, after the
																																																																																				                                // row is built but before it is added, so that line
																																																																																				                                // is dropped.
																																																																																				                                balance = double.Parse(fields[4].Trim().TrimEnd(new char[] { 'C', 'D' }), culture) * (fields[4].Trim().EndsWith("D") ? -1 : 1);

																																																																																						                                // Adding last means a partly parsed line never
																																																																																						                                // reaches the table.
																																																																																						                                dt.Rows.Add(dr);
																																																																																								                            }
																																																																																										                            catch (Exception ex)
																																																																																												                            {
																																																																																														                                if (exceptions.ContainsKey(ex.Message))
																																																																																																                                    exceptions[ex.Message] += 1;
																																																																																																		                                else
																																																																																																					                                    exceptions.Add(ex.Message, 1);
																																																																																																							                            }
																																																																																																									                        }
																																																																																																											                    }
																																																																																																													            }

																																																																																																																        // Errors reach the user only when nothing loaded; if
																																																																																																																        // even one row loaded, per-line failures are dropped
																																																																																																																        // without notice.
																																																																																																																        if (dt.Rows.Count == 0)
																																																																																																																		    {
																																																																																																																		            progress.Text = "ERROR: File does not contain any transactions.";

																																																																																																																			            if (exceptions.Count > 0)
																																																																																																																					            {
																																																																																																																							                StringBuilder sb = new StringBuilder();
																																																																																																																									                // Each message is shown on its own line with its
																																																																																																																									                // count in parentheses.
																																																																																																																									                Array.ForEach(exceptions.Keys.ToArray(), x => sb.Append(x + " (" + Convert.ToString(exceptions[x]) + ")\r\n"));
																																																																																																																											                MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
																																																																																																																											                sb.Length = 0;
																																																																																																																													            }

																																																																																																																		                        // Null tells the host the import failed, and the
																																																																																																																		                        // status label says why.
																																																																																																																		                        return null;
																																																																																																																				        }
																																																																																																																					        else
																																																																																																																						        {
																																																																																																																							            dr = accounts.NewRow();
																																																																																																																								            // Values must match the accounts table's column
																																																																																																																								            // order; the default account fills both name and
																																																																																																																								            // number, and balance is the last line's balance.
																																																																																																																								            dr.ItemArray = new object[] { defaultAccount, defaultAccount, "Current / Checking", cur, balance, 1 };
																																																																																																																									            accounts.Rows.Add(dr);

																																																																																																																										            // Reads column index 1, so Date must be the second
																																																																																																																										            // column of dt; sorting gives the earliest and
																																																																																																																										            // latest dates.
																																																																																																																										            List<DateTime> sortedDates = dt.Rows.Cast<object>().Select(x => Convert.ToDateTime(((DataRow)x)[1])).OrderBy(q => q).ToList();

																																																																																																																											            // Gives the host the statement span, a fixed "CR"
																																																																																																																											            // account type, a single currency and no account
																																																																																																																											            // number.
																																																																																																																											            return new Dictionary<string, object> { { "startDate", sortedDates.First() }, { "endDate", sortedDates.Last() }, { "acType", "CR" }, { "multiCurrency", false }, { "accountNumber", null } };
																																																																																																																												        }
																																																																																																																													        }

																																																																																																																														        public ToolStripButton GetButton(Dictionary<string, object> args)
																																																																																																																															        {
																																																																																																																																            // The host's version from args["version"] is kept in
																																																																																																																																            // Tag, and the fixed 140 by 35 size applies because
																																																																																																																																            // AutoSize is off.
																																																																																																																																            return new ToolStripButton { Text = "Caixa (BR)", DisplayStyle = ToolStripItemDisplayStyle.Text, Tag = Convert.ToString(args["version"]), Size = new Size(140, 35), AutoSize = false, ForeColor = Color.Transparent, AutoToolTip = false };
																																																																																																																																	        }
																																																																																																																																		    }
}
