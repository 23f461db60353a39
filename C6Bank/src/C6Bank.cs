/*
 * Imports a semicolon-delimited, quote-aware UTF-8 bank statement into a caller-supplied
 * transaction table and accounts table, then returns the statement's date range and currency
 * details. The account number comes from a line starting "Agência", and every line after the
 * "Data" header is read as a transaction. A per-date counter builds sequential FITIDs. The first
 * balance seen per account fills the accounts table. Row failures are counted by message and shown
 * together in one message box instead of stopping the load.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic.CompilerServices;
using System.Text;
using System.Globalization;
using System.Drawing;

namespace C6Bank
{
	public class C6Bank : IBasicInterface
	{
		public C6Bank()
		{
		}

		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			var table = (DataTable)args["table"];
			var filePath = Conversions.ToString(args["filePath"]);
			var currency = Conversions.ToString(args["currency"]);
			var accounts = (DataTable)args["accounts"];
			var defAccount = Conversions.ToString(args["defAccount"]);
			var progress = (ToolStripStatusLabel)args["progress"];
			var balances = (Dictionary<string, double>)args["balances"];

			var dictFitId = new Dictionary<DateTime, int>();
			DataRow row = null;
			string[] fields = null;
			DateTime d = DateTime.MinValue;
			var balanceDict = new Dictionary<string, decimal>();
			var _loadErrors = new Dictionary<string, int>();

			// Both tables are cleared first, so a repeated load replaces earlier rows instead of
			// adding to them.
			table.Rows.Clear();
			accounts.Rows.Clear();

			using (var parser = new TextFieldParser(filePath, Encoding.UTF8))
			{
				parser.HasFieldsEnclosedInQuotes = true;
				parser.Delimiters = new string[] { ";" };

				while (!parser.EndOfData)
				{
					fields = parser.ReadFields();

					if (fields[0].StartsWith("Agência"))
					{
						// The account is the text after the last colon, so "Agência: 1 / Conta:
						// 12345" gives "12345".
						defAccount = fields[0].Split(':').Last().Trim();
					}

					if (fields[0].StartsWith("Data"))
					{
						// This inner loop reads to the end of the file. Lines whose first field is
						// not a d/M/yyyy date are skipped without error.
						while (!parser.EndOfData)
						{
							try
							{
								fields = parser.ReadFields();
								if (DateTime.TryParseExact(fields[0].Trim(), new string[] { "d/M/yyyy", "dd/M/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out d))
								{
									if (dictFitId.ContainsKey(d))
									{
										dictFitId[d]++;
									}
									else
									{
										dictFitId.Add(d, 1);
									}

									row = table.NewRow();
									row["Date"] = d;

									// The per-day counter is padded to three digits, so the second
									// transaction on a day ends in "002" after the yyyyMMdd date.
									row["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(d, "yyyyMMdd"), dictFitId[d]);

									// Shorter account numbers are padded with asterisks to nine
									// characters, e.g. "12345" becomes "****12345".
									row["Account"] = defAccount.Trim().PadLeft(9, '*');
									row["Currency"] = currency;
									row["Memo"] = string.Format("{0}", fields[1].Trim());

									// Values are parsed with pt-BR rules (comma decimal). A blank
									// or zero credit column falls back to the debit column,
									// negated, so "" and "150,00" give -150.00.
									if (!string.IsNullOrEmpty(fields[2].Trim()) && decimal.Parse(fields[2].Trim(), CultureInfo.GetCultureInfo("pt-BR")) != 0)
										row["Amount"] = decimal.Parse(fields[2].Trim(), CultureInfo.GetCultureInfo("pt-BR"));
									else
										row["Amount"] = decimal.Parse(fields[3].Trim(), CultureInfo.GetCultureInfo("pt-BR")) * (-1);

									// A zero amount is classed as DEBIT.
									row["TRNTYPE"] = Conversions.ToDecimal(row["Amount"]) > 0 ? "CREDIT" : "DEBIT";

									// Only the first balance read for each account is kept, and
									// later rows do not update it.
									if (!balanceDict.ContainsKey(Conversions.ToString(row["Account"])))
									{
										balanceDict.Add(Conversions.ToString(row["Account"]), decimal.Parse(fields[4].Trim(), CultureInfo.GetCultureInfo("pt-BR")));
									}

									table.Rows.Add(row);
								}
							}
							catch (Exception ex)
							{
								if (_loadErrors.ContainsKey(ex.Message))
								{
									_loadErrors[ex.Message]++;
								}
								else
								{
									_loadErrors.Add(ex.Message, 1);
								}
							}
						}
					}
				}
			}

			if (table.Rows.Count == 0)
			{
				progress.Text = "ERROR: File does not contain any transactions.";
				// A null return signals failure, and the accounts table is left empty.
				return null;
			}

			foreach (var k in balanceDict.Keys)
			{
				try
				{
					var newRow = accounts.NewRow();
					// The values must match the column order of the caller's accounts table.
					newRow.ItemArray = new object[] { k, k, "Current / Checking", currency, balanceDict[k], 1 };
					accounts.Rows.Add(newRow);
				}
				catch (Exception ex)
				{
					if (_loadErrors.ContainsKey(ex.Message))
					{
						_loadErrors[ex.Message]++;
					}
					else
					{
						_loadErrors.Add(ex.Message, 1);
					}
				}
			}

			table.DefaultView.Sort = "Date, FITID ASC";
			progress.Text = "Ready ...";

			if (_loadErrors.Count > 0)
			{
				var sb = new StringBuilder();
				Array.ForEach(_loadErrors.Keys.ToArray(), x => sb.Append(x + " (" + Conversions.ToString(_loadErrors[x]) + ")\r\n"));
				MessageBox.Show(sb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information);
				sb.Length = 0;
			}

			// The list is never empty here, because a load with no rows returned earlier, so First
			// and Last give the range.
			var dates = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList();
			var curs = table.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow)x)["Currency"])).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList().Distinct().ToArray();

			return new Dictionary<string, object>() { { "startDate", dates.First() }, { "endDate", dates.Last() }, { "acType", "CC" }, { "multiCurrency", curs.Count() > 1 }, { "priCur", currency }, { "accountNumber", null } };
		}

		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			// With AutoSize off, the fixed 140x35 size is kept. Tag carries the version string
			// passed in.
			var button = new ToolStripButton();
			button.Text = "C6 Bank (BR)";
			button.DisplayStyle = ToolStripItemDisplayStyle.Text;
			button.Tag = Conversions.ToString(args["version"]);
			button.Size = new Size(140, 35);
			button.AutoSize = false;
			button.ForeColor = Color.Transparent;
			button.AutoToolTip = false;
			return button;
		}
	}
}
