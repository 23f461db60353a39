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
	/// <summary>
	/// Imports a business bank's CSV statement in one of two layouts: a named-header export, or a
	/// fixed-column export that starts with a "Date"/"Description" header.
	/// </summary>
	public class CoopUK : IBasicInterface
	{
		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			ToolStripButton toolStripButton = new ToolStripButton();
			toolStripButton.Text = "Coop Business (UK)";
			toolStripButton.DisplayStyle = ToolStripItemDisplayStyle.Text;
			// The button carries the host's "version" argument in its Tag; it is not used anywhere
			// else in this class.
			toolStripButton.Tag = Conversions.ToString(args["version"]);
			toolStripButton.Size = new Size(140, 35);
			toolStripButton.AutoSize = false;
			toolStripButton.ForeColor = Color.Transparent;
			toolStripButton.AutoToolTip = false;
			return toolStripButton;
		}
		/// <summary>
		/// Clears the transaction and account tables, fills them from the file, and adds new
		/// payees. Returns null when no transaction row could be read.
		/// </summary>
		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			// The checked context makes integer overflow throw, for example in the per-day
			// counters.
			checked
			{
				Dictionary<string, object> result;
				DataTable dataTable = (DataTable)args["table"];
				string str = Conversions.ToString(args["filePath"]);
				string str2 = Conversions.ToString(args["currency"]);
				DataTable obj = (DataTable)args["accounts"];
				DataTable payeeTable = (DataTable)args["payeeTable"];
				string str3 = Conversions.ToString(args["defAccount"]);
				ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
				// Counts the rows seen per date, so that each row gets its own FITID even when
				// several rows share a day.
				Dictionary<DateTime, int> dictionary = new Dictionary<DateTime, int>();
				dataTable.Rows.Clear();
				obj.Rows.Clear();
				string[] cells = null;
				DateTime result2 = DateTime.MinValue;
				Dictionary<string, int> errors = new Dictionary<string, int>();
				Dictionary<string, int> HeaderPositions;
				// Placeholder account number, used until an "Account:" line is read or when the
				// named-header layout leaves the account blank.
				string text = "1234567890";
				string value = null;
				List<string> list = new List<string>();
				decimal num;
				num = default(decimal);
				// Code page 1252 is used so that characters such as "£" in the export decode as
				// single bytes.
				using (TextFieldParser textFieldParser = new TextFieldParser(str, Encoding.GetEncoding(1252)))
				{
					textFieldParser.HasFieldsEnclosedInQuotes = true;
					textFieldParser.Delimiters = new string[1]
					{
						","
					};
					string[] value2 = new string[7]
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
							decimal num2 = default(decimal);
							cells = textFieldParser.ReadFields();
							// The named-header layout is recognised only when all seven column
							// titles appear. Their order may vary, so indexes are looked up by
							// title.
							if (cells.Intersect<string>(value2).Count() == value2.Length)
							{
								HeaderPositions = cells.ToArray().Where((string x) => value2.Contains(x)).Select((string x) => new KeyValuePair<string, int>(x, Array.IndexOf(cells, x)))
									.ToDictionary((KeyValuePair<string, int> x) => x.Key, (KeyValuePair<string, int> x) => x.Value);
								// This loop reads the rest of the file, so the outer loop ends
								// after it.
								while (!textFieldParser.EndOfData)
								{
									try
									{
										cells = textFieldParser.ReadFields();
										// A row whose first cell is not a d/M/yyyy date is skipped
										// without being counted as an error, so trailer and blank
										// lines pass through.
										if (DateTime.TryParseExact(cells[HeaderPositions["Transaction date"]].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out result2) || DateTime.TryParseExact(cells[HeaderPositions["Transaction date"]].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out result2))
										{
											if (dictionary.ContainsKey(result2))
											{
												Dictionary<DateTime, int> dictionary2;
												Dictionary<DateTime, int> dictionary3 = (dictionary2 = dictionary);
												DateTime key;
												DateTime key2 = (key = result2);
												int num3 = dictionary2[key];
												// The second and later rows on a date get 2, 3 and
												// so on. These become the FITID suffix.
												dictionary3[key2] = num3 + 1;
											}
											else
											{
												dictionary.Add(result2, 1);
											}
											// NumberStyles.Any with en-GB accepts "£", thousands
											// separators and a leading minus sign, for example
											// "-1,234.50" gives -1234.50.
											num2 = decimal.Parse(cells[HeaderPositions["Amount (GBP)"]], NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
											DataRow dataRow = dataTable.NewRow();
											dataRow["Date"] = result2;
											// For example, the third row on 5/3/2024 gets
											// FITID20240305003.
											dataRow["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(result2, "yyyyMMdd"), dictionary[result2]);
											// The Trim('-') only removes a hyphen at the very
											// ends. When one part is empty, a space next to the
											// leftover hyphen may remain.
											dataRow["Memo"] = string.Format("{0} - {1}", cells[HeaderPositions["Type of payment"]].Trim(), cells[HeaderPositions["Additional Info"]].Trim()).Trim('-');
											dataRow["Payee"] = cells[HeaderPositions["Customer reference"]].Trim();
											dataRow["Reference"] = cells[HeaderPositions["Bank reference"]].Trim();
											// A zero amount counts as DEBIT.
											dataRow["TRNTYPE"] = ((!(num2 > 0m)) ? "DEBIT" : "CREDIT");
											dataRow["Amount"] = num2;
											dataRow["Currency"] = "GBP";
											dataRow["Account"] = (text = ((!string.IsNullOrEmpty(cells[HeaderPositions["Account Number"]].Trim())) ? cells[HeaderPositions["Account Number"]].Trim() : text));
											dataTable.Rows.Add(dataRow);
										}
									}
									catch (Exception ex3)
									{
										ProjectData.SetProjectError(ex3);
										Exception ex2 = ex3;
										if (errors.ContainsKey(ex2.Message))
										{
											errors[ex2.Message]++;
										}
										else
										{
											errors.Add(ex2.Message, 1);
										}
										ProjectData.ClearProjectError();
									}
								}
								// This layout has no running balance, so the account balance is
								// the sum of all imported amounts.
								num = dataTable.Rows.Cast<DataRow>().Select((DataRow x) => Conversions.ToDecimal(x["Amount"])).Sum();
							}
							else
							{
								// Before the "Date"/"Description" header, lines are only scanned
								// for the account number; everything else is ignored.
								if (!cells.Contains("Date") || !cells.Contains("Description"))
								{
									string text2 = (value = string.Join(",", cells));
									if (!text2.StartsWith("Date Range:") && text2.StartsWith("Account:"))
									{
										// Takes the text after the last colon with commas removed,
										// and caps it at 22 characters.
										text = text2.Split(':').Last().Replace(",", string.Empty).Trim();
										if (text.Length > 22)
										{
											text = text.Substring(0, 22);
										}
									}
									continue;
								}
								while (!textFieldParser.EndOfData)
								{
									try
									{
										cells = textFieldParser.ReadFields();
										if (DateTime.TryParseExact(cells[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out result2) || DateTime.TryParseExact(cells[0].Trim(), "dd/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out result2))
										{
											if (dictionary.ContainsKey(result2))
											{
												Dictionary<DateTime, int> dictionary2;
												Dictionary<DateTime, int> dictionary3 = (dictionary2 = dictionary);
												DateTime key;
												DateTime key2 = (key = result2);
												int num3 = dictionary2[key];
												dictionary3[key2] = num3 + 1;
											}
											else
											{
												dictionary.Add(result2, 1);
											}
											// Column 4 is the money-in amount and column 5 the
											// money-out amount. An empty column 4 means the row is
											// a debit.
											string typeOfTrn = (string.IsNullOrEmpty(cells[4].Trim()) ? "DEBIT" : "CREDIT");
											// These later checks take priority over the
											// DEBIT/CREDIT default. If several match, the last one
											// wins.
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
											num2 = decimal.Parse(string.IsNullOrEmpty(cells[4].Trim()) ? cells[5].Trim() : cells[4].Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
											DataRow dataRow = dataTable.NewRow();
											dataRow["Date"] = result2;
											dataRow["FITID"] = "FITID" + Strings.Format(result2, "yyyyMMdd") + dictionary[result2].ToString("D3");
											dataRow["Memo"] = ((!string.IsNullOrEmpty(cells[6].Trim())) ? string.Join(" - ", cells[1].Trim(), cells[6].Trim()) : cells[1].Trim());
											dataRow["Payee"] = cells[3].Trim();
											dataRow["Reference"] = cells[2].Trim();
											dataRow["TRNTYPE"] = typeOfTrn;
											// The money-out amount is made negative, so credits
											// are positive and debits negative.
											dataRow["Amount"] = num2 * (string.IsNullOrEmpty(cells[4].Trim()) ? (-1) : 1);
											dataRow["Currency"] = "GBP";
											dataRow["Account"] = text;
											dataTable.Rows.Add(dataRow);
											// Only payees on money-out rows are collected, with no
											// duplicates.
											if (!string.IsNullOrEmpty(cells[5].Trim()) && !string.IsNullOrEmpty(cells[3].Trim()) && !list.Contains(cells[3].Trim()))
											{
												list.Add(cells[3].Trim());
											}
											// Column 7 is the running balance. The last row that
											// parses successfully sets the account balance.
											num = decimal.Parse(cells[7].Trim(), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"));
										}
									}
									catch (Exception ex3)
									{
										ProjectData.SetProjectError(ex3);
										Exception ex = ex3;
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
						catch (Exception ex3)
						{
							ProjectData.SetProjectError(ex3);
							Exception ex = ex3;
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
					// Errors are not shown in this case, because the method returns before they
					// are reported.
					if (dataTable.Rows.Count == 0)
					{
						progress.Text = "ERROR: File does not contain any transactions.";
						return null;
					}
				}
				try
				{
					DataRow dataRow = obj.NewRow();
					// The positions must match the host's accounts table columns. The account
					// number is used both as the ID and as the name.
					dataRow.ItemArray = new object[6]
					{
						text,
						text,
						"Current / Checking",
						str2,
						Conversions.ToString(num),
						1
					};
					obj.Rows.Add(dataRow);
				}
				catch (Exception ex3)
				{
					ProjectData.SetProjectError(ex3);
					Exception ex = ex3;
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
				if (list.Count > 0)
				{
					// Keeps at most the first 32 characters, after runs of whitespace have been
					// collapsed to single spaces.
					Regex regex = new Regex(".{0,32}");
					foreach (string item in list)
					{
						try
						{
							if (string.IsNullOrEmpty(item))
							{
								continue;
							}
							string name = regex.Match(Regex.Replace(item.Trim(), "\\s+", " ")).Value.Trim();
							// The payee is only added if no existing row has exactly the same
							// NAME.
							if (!payeeTable.Rows.Cast<object>().Select((object x) => Conversions.ToString(((DataRow)x)["NAME"])).ToList()
								.Contains(name))
							{
								DataRow dataRow = payeeTable.NewRow();
								dataRow["NAME"] = name;
								payeeTable.Rows.Add(dataRow);
							}
						}
						catch (Exception ex3)
						{
							ProjectData.SetProjectError(ex3);
							Exception ex = ex3;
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
				dataTable.DefaultView.Sort = "Date, FITID ASC";
				progress.Text = "Ready ...";
				if (errors.Count > 0)
				{
					StringBuilder sb = new StringBuilder();
					// Each distinct error message is listed once, together with how many times it
					// happened.
					Array.ForEach(errors.Keys.ToArray(), delegate(string x)
					{
						sb.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n");
					});
					MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					sb.Length = 0;
				}
				// Column index 1 must be the "Date" column of the host's table. The list is never
				// empty, because empty files have already returned.
				List<DateTime> source = dataTable.Rows.Cast<object>().Select((object x) => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q)
					.ToList();
				result = new Dictionary<string, object>
				{
					{
						"startDate",
						source.First()
					},
					{
						"endDate",
						source.Last()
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
