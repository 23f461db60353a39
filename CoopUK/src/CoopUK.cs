/*
 * Reads a comma-separated bank statement export into tables supplied by the caller (transactions,
 * the account and payees) and gives the host a toolbar button. LoadFile clears the transaction and
 * account tables, then reads lines until it finds one of two header styles. The first style is a
 * row holding all seven listed titles, whose columns are looked up by name. The second is a row
 * with "Date" and "Description", whose columns are read by fixed position. A failing row is
 * counted by its exception message instead of stopping the load, and the counts are shown in one
 * message box at the end.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
namespace CoopUK
{
	public class CoopUK : IBasicInterface
	{
		/// <summary>
		/// Builds a fixed-size, text-only button and stores the host's "version" argument in Tag as
		/// a string; args must contain that key.
		/// </summary>
		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			ToolStripButton toolStripButton = new ToolStripButton();
			toolStripButton.Text = "Coop Business (UK)";
			toolStripButton.DisplayStyle = ToolStripItemDisplayStyle.Text;
			toolStripButton.Tag = Conversions.ToString(args["version"]);
			toolStripButton.Size = new Size(140, 35);
			toolStripButton.AutoSize = false;
			toolStripButton.ForeColor = Color.Transparent;
			toolStripButton.AutoToolTip = false;
			return toolStripButton;
		}
		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			// Integer arithmetic in this block throws OverflowException instead of wrapping.
			checked
			{
				Dictionary<string, object> result;
				DataTable transactionTable = (DataTable)args["table"];
				string filePath = Conversions.ToString(args["filePath"]);
				string currency = Conversions.ToString(args["currency"]);
				DataTable accountTable = (DataTable)args["accounts"];
				DataTable payeeTable = (DataTable)args["payeeTable"];
				Conversions.ToString(args["defAccount"]);
				ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
				// Counts rows per date so each FITID gets a sequence number within its day.
				Dictionary<DateTime, int> rowsPerDate = new Dictionary<DateTime, int>();
				transactionTable.Rows.Clear();
				accountTable.Rows.Clear();
				string[] cells = null;
				DateTime date = DateTime.MinValue;
				Dictionary<string, int> errors = new Dictionary<string, int>();
				Dictionary<string, int> HeaderPositions;
				// Kept only if neither an "Account:" line nor a non-empty Account Number cell
				// replaces it; the last value seen is used for the account row.
				string accountNumber = "1234567890";
				List<string> payees = new List<string>();
				decimal balance;
				balance = default(decimal);
				// Reads the file as Windows-1252 text, with quoted fields allowed to contain
				// commas.
				using (TextFieldParser textFieldParser = new TextFieldParser(filePath, Encoding.GetEncoding(1252)))
				{
					textFieldParser.HasFieldsEnclosedInQuotes = true;
					textFieldParser.Delimiters = new string[1]
					{
						","
					};
					string[] headerTitles = new string[7]
					{
						"Transaction date",
						"Account Number",
						"Bank reference",
						"Type of payment",
						"Customer reference",
						"Amount (GBP)",
						"Additional Info"
					};
					while (!textFieldParser.EndOfData)
					{
						try
						{
							decimal amount = default(decimal);
							cells = textFieldParser.ReadFields();
							// Each of the seven titles must appear somewhere in the row; extra
							// columns and any order are accepted, because positions are looked up
							// below.
							if (cells.Intersect(headerTitles).Count() == headerTitles.Length)
							{
								// Maps each title to its column index; a title repeated in the row
								// makes ToDictionary throw, and the outer catch counts that.
								HeaderPositions = cells.ToArray().Where((string x) => headerTitles.Contains(x)).Select((string x) => new KeyValuePair<string, int>(x, Array.IndexOf(cells, x)))
									.ToDictionary((KeyValuePair<string, int> x) => x.Key, (KeyValuePair<string, int> x) => x.Value);
								// Consumes the rest of the file, so the outer loop ends once this
								// finishes.
								while (!textFieldParser.EndOfData)
								{
									try
									{
										cells = textFieldParser.ReadFields();
										// Rows whose date cell fails to parse, such as blank or
										// footer lines, are skipped without counting an error.
										if (DateTime.TryParseExact(cells[HeaderPositions["Transaction date"]].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date) || DateTime.TryParseExact(cells[HeaderPositions["Transaction date"]].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date))
										{
											if (rowsPerDate.ContainsKey(date))
											{
												rowsPerDate[date] = rowsPerDate[date] + 1;
											}
											else
											{
												rowsPerDate.Add(date, 1);
											}
											// NumberStyles.Any with en-GB accepts "£", thousands
											// separators, a leading minus and parentheses, so
											// "(12.50)" gives -12.50. A parse failure is counted,
											// but the date counter has already been raised, which
											// leaves a gap in that day's FITID numbers.
											amount = decimal.Parse(cells[HeaderPositions["Amount (GBP)"]], NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
											DataRow transactionRow = transactionTable.NewRow();
											transactionRow["Date"] = date;
											// For example, the third row on a date gets "FITID"
											// plus the date as yyyyMMdd plus "003".
											transactionRow["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(date, "yyyyMMdd"), rowsPerDate[date]);
											transactionRow["Memo"] = string.Format("{0} - {1}", cells[HeaderPositions["Type of payment"]].Trim(), cells[HeaderPositions["Additional Info"]].Trim()).Trim('-');
											transactionRow["Payee"] = cells[HeaderPositions["Customer reference"]].Trim();
											transactionRow["Reference"] = cells[HeaderPositions["Bank reference"]].Trim();
											// A zero amount counts as DEBIT.
											transactionRow["TRNTYPE"] = ((!(amount > 0m)) ? "DEBIT" : "CREDIT");
											transactionRow["Amount"] = amount;
											transactionRow["Currency"] = "GBP";
											// A blank Account Number cell reuses the previous
											// account; the assignment also updates accountNumber
											// for the account row.
											transactionRow["Account"] = (accountNumber = ((!string.IsNullOrEmpty(cells[HeaderPositions["Account Number"]].Trim())) ? cells[HeaderPositions["Account Number"]].Trim() : accountNumber));
											transactionTable.Rows.Add(transactionRow);
										}
									}
									catch (Exception ex)
									{
										// The ProjectData calls keep the Visual Basic Err state.
										// Errors are grouped by message, so two identical messages
										// show once with "(2)".
										ProjectData.SetProjectError(ex);
										if (errors.ContainsKey(ex.Message))
										{
											errors[ex.Message]++;
										}
										else
										{
											errors.Add(ex.Message, 1);
										}
										ProjectData.ClearProjectError();
									}
								}
								// Here the closing balance is the sum of this file's amounts,
								// because the table was cleared at the start.
								balance = transactionTable.Rows.Cast<DataRow>().Select((DataRow x) => Conversions.ToDecimal(x["Amount"])).Sum();
							}
							else
							{
								// A row lacking "Date" or "Description" is preamble; of such rows,
								// only an "Account:" line is used.
								if (!cells.Contains("Date") || !cells.Contains("Description"))
								{
									string line = string.Join(",", cells);
									if (!line.StartsWith("Date Range:") && line.StartsWith("Account:"))
									{
										// Takes the text after the last colon, removes the commas
										// left by rejoining the split fields, and keeps at most 22
										// characters.
										accountNumber = line.Split(':').Last().Replace(",", string.Empty).Trim();
										if (accountNumber.Length > 22)
										{
											accountNumber = accountNumber.Substring(0, 22);
										}
									}
									continue;
								}
								// Fixed layout: 0 date, 1 description, 2 reference, 3 payee, 4
								// credit amount, 5 debit amount, 6 extra memo text, 7 running
								// balance.
								while (!textFieldParser.EndOfData)
								{
									try
									{
										cells = textFieldParser.ReadFields();
										if (DateTime.TryParseExact(cells[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date) || DateTime.TryParseExact(cells[0].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date))
										{
											if (rowsPerDate.ContainsKey(date))
											{
												rowsPerDate[date] = rowsPerDate[date] + 1;
											}
											else
											{
												rowsPerDate.Add(date, 1);
											}
											// The base type depends on whether column 4 is filled;
											// the description prefixes below override it with more
											// specific OFX types.
											string typeOfTrn = (string.IsNullOrEmpty(cells[4].Trim()) ? "DEBIT" : "CREDIT");
											if (cells[1].StartsWith("Direct Debit"))
											{
												typeOfTrn = "DIRECTDEBIT";
											}
											if (cells[1].StartsWith("Standing Order"))
											{
												typeOfTrn = "REPEATPMT";
											}
											if (cells[1].StartsWith("BACS Credit"))
											{
												typeOfTrn = "DIRECTDEP";
											}
											if (cells[1].StartsWith("Bank Credit Interest"))
											{
												typeOfTrn = "INT";
											}
											if (cells[1].StartsWith("Own Account Credit"))
											{
												typeOfTrn = "DEP";
											}
											// Uses column 4 if it is filled, otherwise column 5,
											// which is negated below; for example, an empty column
											// 4 and "12.50" in column 5 store -12.50.
											amount = decimal.Parse(string.IsNullOrEmpty(cells[4].Trim()) ? cells[5].Trim() : cells[4].Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
											DataRow transactionRow = transactionTable.NewRow();
											transactionRow["Date"] = date;
											transactionRow["FITID"] = "FITID" + Strings.Format(date, "yyyyMMdd") + rowsPerDate[date].ToString("D3");
											transactionRow["Memo"] = ((!string.IsNullOrEmpty(cells[6].Trim())) ? string.Join(" - ", cells[1].Trim(), cells[6].Trim()) : cells[1].Trim());
											transactionRow["Payee"] = cells[3].Trim();
											transactionRow["Reference"] = cells[2].Trim();
											transactionRow["TRNTYPE"] = typeOfTrn;
											transactionRow["Amount"] = amount * (string.IsNullOrEmpty(cells[4].Trim()) ? (-1) : 1);
											transactionRow["Currency"] = "GBP";
											transactionRow["Account"] = accountNumber;
											transactionTable.Rows.Add(transactionRow);
											// Collects payees only from debit rows, without
											// duplicates.
											if (!string.IsNullOrEmpty(cells[5].Trim()) && !string.IsNullOrEmpty(cells[3].Trim()) && !payees.Contains(cells[3].Trim()))
											{
												payees.Add(cells[3].Trim());
											}
											// Overwritten on every parsed row, so the final
											// balance is the running-balance cell of the last
											// dated row in file order.
											balance = decimal.Parse(cells[7].Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
										}
									}
									catch (Exception ex)
									{
										ProjectData.SetProjectError(ex);
										if (errors.ContainsKey(ex.Message))
										{
											errors[ex.Message]++;
										}
										else
										{
											errors.Add(ex.Message, 1);
										}
										ProjectData.ClearProjectError();
									}
								}
							}
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							if (errors.ContainsKey(ex.Message))
							{
								errors[ex.Message]++;
							}
							else
							{
								errors.Add(ex.Message, 1);
							}
							ProjectData.ClearProjectError();
						}
					}
					// Returning null here leaves the account table cleared and the payee table
					// unchanged.
					if (transactionTable.Rows.Count == 0)
					{
						progress.Text = "ERROR: File does not contain any transactions.";
						return null;
					}
				}
				try
				{
					DataRow accountRow = accountTable.NewRow();
					// ItemArray assumes the account table has exactly these six columns in this
					// order; the balance is stored as a string.
					accountRow.ItemArray = new object[6]
					{
						accountNumber,
						accountNumber,
						"Current / Checking",
						currency,
						Conversions.ToString(balance),
						1
					};
					accountTable.Rows.Add(accountRow);
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					if (errors.ContainsKey(ex.Message))
					{
						errors[ex.Message]++;
					}
					else
					{
						errors.Add(ex.Message, 1);
					}
					ProjectData.ClearProjectError();
				}
				if (payees.Count > 0)
				{
					// Collapses runs of whitespace and keeps the first 32 characters; the match
					// always succeeds, even on a short name.
					Regex regex = new Regex(".{0,32}");
					foreach (string payee in payees)
					{
						try
						{
							if (string.IsNullOrEmpty(payee))
							{
								continue;
							}
							string name = regex.Match(Regex.Replace(payee.Trim(), "\\s+", " ")).Value.Trim();
							// The list of existing names is rebuilt for each payee and compared
							// exactly and case-sensitively, so only new names are added.
							if (!payeeTable.Rows.Cast<object>().Select((object x) => Conversions.ToString(((DataRow)x)["NAME"])).ToList()
								.Contains(name))
							{
								DataRow payeeRow = payeeTable.NewRow();
								payeeRow["NAME"] = name;
								payeeTable.Rows.Add(payeeRow);
							}
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							if (errors.ContainsKey(ex.Message))
							{
								errors[ex.Message]++;
							}
							else
							{
								errors.Add(ex.Message, 1);
							}
							ProjectData.ClearProjectError();
						}
					}
				}
				// Sorting the default view orders what the host displays; the row order inside the
				// table is not changed.
				transactionTable.DefaultView.Sort = "Date, FITID ASC";
				progress.Text = "Ready ...";
				if (errors.Count > 0)
				{
					StringBuilder sb = new StringBuilder();
					Array.ForEach(errors.Keys.ToArray(), delegate(string x)
					{
						sb.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n");
					});
					MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					sb.Length = 0;
				}
				// Column index 1 is assumed to be Date. The rows checked earlier guarantee the
				// list is not empty, so First and Last give the date range.
				List<DateTime> transactionDates = transactionTable.Rows.Cast<object>().Select((object x) => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q)
					.ToList();
				// accountNumber is returned as null, while the account itself was written to the
				// account table above.
				result = new Dictionary<string, object>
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
						"CR"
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
				return result;
			}
		}
	}
}
