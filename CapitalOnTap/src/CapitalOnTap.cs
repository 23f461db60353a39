using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using CapitalOnTap.My;

namespace CapitalOnTap
{
	public class CapitalOnTap : IBasicInterface
	{
		public CapitalOnTap()
		{
		}

		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			ToolStripButton toolStripButton = new ToolStripButton();
			string text = Conversions.ToString(args["version"]);
			toolStripButton.Text = "Capital On Tap (UK)";
			toolStripButton.DisplayStyle = ToolStripItemDisplayStyle.Text;
			toolStripButton.Tag = text;
			toolStripButton.Size = new Size(140, 35);
			toolStripButton.AutoSize = false;
			toolStripButton.ForeColor = Color.Transparent;
			toolStripButton.AutoToolTip = false;
			return toolStripButton;
		}

		/// <summary>
		/// Returns null when no row was imported; otherwise the date range, a balance keyed by
		/// currency and account details.
		/// </summary>
		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			DataTable dataTable = (DataTable)args["table"];
			string text = Conversions.ToString(args["filePath"]);
			string currency = Conversions.ToString(args["currency"]);
			DataTable dataTable2 = (DataTable)args["accounts"];
			string text2 = Conversions.ToString(args["dateFormat"]);
			string text3 = Conversions.ToString(args["defAccount"]);
			ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
			Dictionary<string, double> dictionary = (Dictionary<string, double>)args["balances"];
			Dictionary<DateTime, int> counter = new Dictionary<DateTime, int>();
			DataRow dataRow = null;
			string[] array = null;
			Dictionary<string, int> ErrorList = new Dictionary<string, int>();
			List<DateTime> list = new List<DateTime>();
			string text4 = "Current / Checking";
			Dictionary<DateTime, int> dictionary3;
			DateTime key;
			using (TextFieldParser textFieldParser = new TextFieldParser(text, Encoding.GetEncoding(1252)) { HasFieldsEnclosedInQuotes = true, Delimiters = new string[] { "," } })
			{
				try
				{
					array = textFieldParser.ReadFields();
					// All 14 header names must be present; extra or reordered columns still pass,
					// but fields are read by fixed position below.
					if (array.Intersect(new string[]
					{
						"Clearance Date",
						"Authorisation Date",
						"Description",
						"Amount",
						"Original Amount",
						"Original Currency",
						"Merchant Name",
						"Card Ending",
						"Cardholder Name",
						"Card Name",
						"Transaction Type",
						"Category",
						"Has Receipts",
						"Note"
					}).Count<string>() == 14)
					{
						// Both tables are cleared only once the header matches, so a wrong file
						// leaves earlier data in place.
						dataTable2.Rows.Clear();
						dataTable.Rows.Clear();
						string[] array2 = CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns('d');
						// A format of four characters or fewer, or "Default", is ignored and the
						// culture's short date patterns are kept.
						if (text2.Length > 4 && Operators.CompareString(text2, "Default", false) != 0)
						{
							MySettings.Default.dateFormat = text2;
							MySettings.Default.Save();
							array2 = new string[] { text2 };
						}
						if (!string.IsNullOrEmpty(MySettings.Default.dateFormat))
						{
							// The saved format is tried first; Union drops it from the culture
							// list if it is already there.
							array2 = new string[] { MySettings.Default.dateFormat }.Union(array2).ToArray();
						}
						while (!textFieldParser.EndOfData)
						{
							array = textFieldParser.ReadFields();
							DateTime dateTime;
							// Rows whose first field fails every pattern are skipped without being
							// counted as errors.
							if (DateTime.TryParseExact(array[0], array2, null, DateTimeStyles.None, out dateTime))
							{
								if (!list.Contains(dateTime))
								{
									list.Add(dateTime);
								}
								try
								{
									dataRow = dataTable.NewRow();
									dataRow["Date"] = dateTime;
									DateTime dateTime2;
									dataRow["valueDate"] = DateTime.TryParseExact(array[1], array2, null, DateTimeStyles.None, out dateTime2) ? dateTime2 : dateTime;
									dataRow["Memo"] = array[2].Trim();
									dataRow["Payee"] = array[6].Trim();
									// The sign is flipped, so a positive export amount becomes a
									// debit.
									dataRow["Amount"] = decimal.Multiply(decimal.Parse(array[4].Trim(), NumberStyles.Any, CultureInfo.CurrentUICulture), decimal.MinusOne);
									// Currency is set only for a three-character code; otherwise
									// the column keeps its default.
									if (!string.IsNullOrEmpty(array[5].Trim()) && array[5].Trim().Length == 3)
									{
										dataRow["Currency"] = array[5].Trim();
									}
									dataRow["TRNTYPE"] = (Operators.ConditionalCompareObjectLess(dataRow["Amount"], 0, false) ? "DEBIT" : "CREDIT");
									if (counter.ContainsKey(dateTime))
									{
										dictionary3 = counter;
										key = dateTime;
										dictionary3[key] = checked(dictionary3[key] + 1);
									}
									else
									{
										counter.Add(dateTime, 1);
									}
									// The per-date counter keeps ids unique within a date: the
									// third row dated 5 Mar 2024 gets "FITID20240305120000003"
									// ("hh" gives 12 for midnight). More than 999 rows on one date
									// widens the suffix.
									dataRow["FITID"] = "FITID" + Strings.Format(dateTime, "yyyyMMddhhmmss") + counter[dateTime].ToString("D3");
									dataTable.Rows.Add(dataRow);
								}
								catch (Exception ex2)
								{
									ProjectData.SetProjectError(ex2);
									Exception ex = ex2;
									if (ErrorList.ContainsKey(ex.Message))
									{
										Dictionary<string, int> dictionary4 = ErrorList;
										string message = ex.Message;
										dictionary4[message] = checked(dictionary4[message] + 1);
									}
									else
									{
										ErrorList.Add(ex.Message, 1);
									}
									ProjectData.ClearProjectError();
								}
							}
						}
					}
					else
					{
						toolStripStatusLabel.Text = "ERROR: File does not contain the expected columns.";
					}
				}
				catch (Exception ex4)
				{
					ProjectData.SetProjectError(ex4);
					Exception ex3 = ex4;
					if (ErrorList.ContainsKey(ex3.Message))
					{
						Dictionary<string, int> dictionary4 = ErrorList;
						string message = ex3.Message;
						dictionary4[message] = checked(dictionary4[message] + 1);
					}
					else
					{
						ErrorList.Add(ex3.Message, 1);
					}
					ProjectData.ClearProjectError();
				}
			}
			Dictionary<string, object> result;
			if (dataTable.Rows.Count == 0)
			{
				toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
				result = null;
			}
			else
			{
				dataTable.DefaultView.Sort = "Date, FITID ASC";
				DataRow dataRow2 = dataTable2.NewRow();
				// Add throws if the passed balances already hold this currency.
				dictionary.Add(currency, dataTable.Rows.Cast<DataRow>().Select(x => x).Sum(x => Conversions.ToDouble(x["Amount"])));
				dataRow2.ItemArray = new object[]
				{
					text3,
					text3,
					text4,
					currency,
					dictionary[currency]
				};
				dataTable2.Rows.Add(dataRow2);
				toolStripStatusLabel.Text = "Ready ...";
				if (ErrorList.Count > 0)
				{
					StringBuilder errors = new StringBuilder();
					Array.ForEach(ErrorList.Keys.ToArray(), x => errors.Append(x + " (" + Conversions.ToString(ErrorList[x]) + ")\r\n"));
					MessageBox.Show(errors.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					errors.Length = 0;
				}
				result = new Dictionary<string, object>
				{
					{
						"startDate",
						list.Min()
					},
					{
						"endDate",
						list.Max()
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
						text3
					},
					{
						"balances",
						dictionary
					}
				};
			}
			return result;
		}
	}
}
