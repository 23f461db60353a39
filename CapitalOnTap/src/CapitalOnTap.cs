/*
 * Imports a Capital on Tap (UK) CSV export into tables that the caller supplies. GetButton builds
 * the toolbar entry. LoadFile checks the header, clears both tables and turns each dated row into
 * a transaction with a per-day FITID. It then adds one account row whose balance is the sum of the
 * amounts. Errors are counted by message and shown together, and the result is a summary
 * dictionary, or null when no transaction loaded.
 */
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

		/// <summary>
		/// Builds a fixed-size, text-only button and keeps the host's "version" argument in its
		/// Tag.
		/// </summary>
		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			ToolStripButton toolStripButton = new ToolStripButton();
			string version = Conversions.ToString(args["version"]);
			toolStripButton.Text = "Capital On Tap (UK)";
			toolStripButton.DisplayStyle = ToolStripItemDisplayStyle.Text;
			toolStripButton.Tag = version;
			toolStripButton.Size = new Size(140, 35);
			toolStripButton.AutoSize = false;
			toolStripButton.ForeColor = Color.Transparent;
			toolStripButton.AutoToolTip = false;
			return toolStripButton;
		}

		/// <summary>
		/// Every input comes from args by key: table, filePath, currency, accounts, dateFormat,
		/// defAccount, progress and balances. The tables and the balances dictionary are changed in
		/// place.
		/// </summary>
		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			DataTable transactionTable = (DataTable)args["table"];
			string filePath = Conversions.ToString(args["filePath"]);
			string currency = Conversions.ToString(args["currency"]);
			DataTable accountTable = (DataTable)args["accounts"];
			string dateFormat = Conversions.ToString(args["dateFormat"]);
			string defAccount = Conversions.ToString(args["defAccount"]);
			ToolStripStatusLabel toolStripStatusLabel = (ToolStripStatusLabel)args["progress"];
			Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
			Dictionary<DateTime, int> counter = new Dictionary<DateTime, int>();
			DataRow transactionRow = null;
			string[] fields = null;
			Dictionary<string, int> ErrorList = new Dictionary<string, int>();
			List<DateTime> dates = new List<DateTime>();
			string accountType = "Current / Checking";
			using (TextFieldParser textFieldParser = new TextFieldParser(filePath, Encoding.GetEncoding(1252)) { HasFieldsEnclosedInQuotes = true, Delimiters = new string[] { "," } })
			{
				try
				{
					fields = textFieldParser.ReadFields();
					// Intersect yields distinct names, so 14 means every expected heading appears
					// in the first line and extra columns still pass. Rows are then read by index,
					// so the columns must come in this order.
					if (fields.Intersect(new string[]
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
					}).Count() == 14)
					{
						// Both tables are cleared only after the header passes.
						accountTable.Rows.Clear();
						transactionTable.Rows.Clear();
						string[] datePatterns = CultureInfo.CurrentCulture.DateTimeFormat.GetAllDateTimePatterns('d');
						// A chosen format longer than four characters, other than "Default", is
						// saved and replaces the culture's short date patterns.
						if (dateFormat.Length > 4 && Operators.CompareString(dateFormat, "Default", false) != 0)
						{
							MySettings.Default.dateFormat = dateFormat;
							MySettings.Default.Save();
							datePatterns = new string[] { dateFormat };
						}
						if (!string.IsNullOrEmpty(MySettings.Default.dateFormat))
						{
							// Union puts the saved format first and drops duplicates, so it is
							// tried before the culture patterns.
							datePatterns = new string[] { MySettings.Default.dateFormat }.Union(datePatterns).ToArray();
						}
						while (!textFieldParser.EndOfData)
						{
							fields = textFieldParser.ReadFields();
							DateTime date;
							// Rows whose first field is not a date are skipped without being
							// counted as errors.
							if (DateTime.TryParseExact(fields[0], datePatterns, null, DateTimeStyles.None, out date))
							{
								if (!dates.Contains(date))
								{
									dates.Add(date);
								}
								try
								{
									transactionRow = transactionTable.NewRow();
									transactionRow["Date"] = date;
									DateTime valueDate;
									// A blank or unparseable authorisation date falls back to the
									// clearance date.
									transactionRow["valueDate"] = DateTime.TryParseExact(fields[1], datePatterns, null, DateTimeStyles.None, out valueDate) ? valueDate : date;
									transactionRow["Memo"] = fields[2].Trim();
									transactionRow["Payee"] = fields[6].Trim();
									// The sign is flipped, so a file amount of 12.50 becomes
									// -12.50 and a DEBIT, while -20.00 becomes 20.00 and a CREDIT.
									transactionRow["Amount"] = decimal.Multiply(decimal.Parse(fields[3].Trim(), NumberStyles.Any, CultureInfo.CurrentUICulture), decimal.MinusOne);
									// The amount is the account's, so a row with a three-character
									// original currency is booked in the account currency too;
									// otherwise the column keeps its default.
									if (!string.IsNullOrEmpty(fields[5].Trim()) && fields[5].Trim().Length == 3)
									{
										transactionRow["Currency"] = currency;
									}
									transactionRow["TRNTYPE"] = (Operators.ConditionalCompareObjectLess(transactionRow["Amount"], 0, false) ? "DEBIT" : "CREDIT");
									if (counter.ContainsKey(date))
									{
										counter[date] = checked(counter[date] + 1);
									}
									else
									{
										counter.Add(date, 1);
									}
									// For example, the third row on one date gets suffix 003 after
									// the date stamp. The 1000th row's suffix grows to four
									// digits.
									transactionRow["FITID"] = "FITID" + Strings.Format(date, "yyyyMMddhhmmss") + counter[date].ToString("D3");
									transactionTable.Rows.Add(transactionRow);
								}
								catch (Exception ex)
								{
									// A failing row, such as one with a bad amount or too few
									// fields, is dropped and its message counted, and reading goes
									// on.
									ProjectData.SetProjectError(ex);
									if (ErrorList.ContainsKey(ex.Message))
									{
										ErrorList[ex.Message] = checked(ErrorList[ex.Message] + 1);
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
				catch (Exception ex)
				{
					// A failure outside a row, such as an unreadable file, stops reading but is
					// counted the same way.
					ProjectData.SetProjectError(ex);
					if (ErrorList.ContainsKey(ex.Message))
					{
						ErrorList[ex.Message] = checked(ErrorList[ex.Message] + 1);
					}
					else
					{
						ErrorList.Add(ex.Message, 1);
					}
					ProjectData.ClearProjectError();
				}
			}
			Dictionary<string, object> result;
			if (transactionTable.Rows.Count == 0)
			{
				toolStripStatusLabel.Text = "ERROR: File does not contain any transactions.";
				result = null;
			}
			else
			{
				transactionTable.DefaultView.Sort = "Date, FITID ASC";
				DataRow accountRow = accountTable.NewRow();
				// The balance is the sum of all amounts, so -12.50 and 20.00 give 7.50. It is
				// stored under the currency key.
				balances.Add(currency, transactionTable.Rows.Cast<DataRow>().Select(x => x).Sum(x => Conversions.ToDouble(x["Amount"])));
				// ItemArray fills columns by position, so the account table's first five columns
				// must follow this order.
				accountRow.ItemArray = new object[]
				{
					defAccount,
					defAccount,
					accountType,
					currency,
					balances[currency]
				};
				accountTable.Rows.Add(accountRow);
				toolStripStatusLabel.Text = "Ready ...";
				if (ErrorList.Count > 0)
				{
					StringBuilder errors = new StringBuilder();
					// Each distinct message is listed once with its count, as "message (3)".
					Array.ForEach(ErrorList.Keys.ToArray(), x => errors.Append(x + " (" + Conversions.ToString(ErrorList[x]) + ")\r\n"));
					MessageBox.Show(errors.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					errors.Length = 0;
				}
				// The date range covers every parsed clearance date, including rows that later
				// failed to load.
				result = new Dictionary<string, object>
				{
					{
						"startDate",
						dates.Min()
					},
					{
						"endDate",
						dates.Max()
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
						defAccount
					},
					{
						"balances",
						balances
					}
				};
			}
			return result;
		}
	}
}
