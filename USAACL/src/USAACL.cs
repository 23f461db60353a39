/*
 * Imports a bank CSV export into a caller-supplied transaction table and returns statement details
 * in a dictionary. LoadFile clears the table and the accounts table, then turns each parseable
 * line into a dated row with amount, type, payee and a generated FITID. From the loaded rows it
 * builds per-account currency totals, the date range and the primary currency. Failing lines are
 * tallied by error message, and they are shown to the user only when no row loaded, in which case
 * null is returned. GetButton supplies the toolbar entry and carries the version in its tag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace USAACL
{
	public class USAACL : IBasicInterface
	{
		public USAACL()
			: base()
		{
		}

		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			// All nine keys must be present in args, because the dictionary indexer throws on a
			// missing key before any work starts.
			DataTable table = (DataTable)args["table"];
			string filePath = Conversions.ToString(args["filePath"]);
			string currency = Conversions.ToString(args["currency"]);
			string dateFormat = Conversions.ToString(args["dateFormat"]);
			DataTable accounts = (DataTable)args["accounts"];
			string defAccount = Conversions.ToString(args["defAccount"]);
			ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
			Dictionary<string, double> balances = (Dictionary<string, double>)args["balances"];
			DataTable payeeTable = (DataTable)args["payeeTable"];
			// Counts rows per yyyyMMdd day, so each day's FITIDs get an increasing sequence
			// number.
			Dictionary<string, int> records = new Dictionary<string, int>();
			string key = null;
			string[] csvRow = null;
			DataRow row = null;
			DateTime rowDate = DateTime.MinValue;
			string desc = null;
			// Maps each distinct exception message to how many lines raised it.
			Dictionary<string, int> errors = new Dictionary<string, int>();
			table.Rows.Clear();
			accounts.Rows.Clear();
			// Code page 1252 is Windows Western European; quoting is enabled so a comma inside
			// quotes stays within one field.
			TextFieldParser csv = new TextFieldParser(filePath, Encoding.GetEncoding(1252));
			csv.HasFieldsEnclosedInQuotes = true;
			csv.Delimiters = new string[1] { "," };
			try
			{
				while (!csv.EndOfData)
				{
					try
					{
						csvRow = csv.ReadFields();
						// Column 2 holds the date. "Default" selects M/d/yyyy, and any other value
						// is used as the exact format under the invariant culture. Lines whose
						// date fails to parse, such as a header, are skipped and are not counted
						// as errors.
						if (DateTime.TryParseExact(csvRow[2].Trim(), ((string.Compare(dateFormat, "Default") != 0) ? dateFormat : "M/d/yyyy"), CultureInfo.InvariantCulture, DateTimeStyles.None, out rowDate))
						{
							key = rowDate.ToString("yyyyMMdd").Trim();
							row = table.NewRow();
							row["Date"] = rowDate;
							// Column 6 is the amount with every "--" removed, so "--12.50" parses
							// as 12.50. A zero or negative amount becomes DEBIT.
							row["Amount"] = decimal.Parse(csvRow[6].Replace("--", string.Empty).Trim());
							row["TRNTYPE"] = ((decimal.Compare(Conversions.ToDecimal(row["Amount"]), 0m) > 0) ? "CREDIT" : "DEBIT");
							if (records.ContainsKey(key))
							{
								checked
								{
									records[key]++;
								}
							}
							else
							{
								records.Add(key, 1);
							}
							// The third row on a given day gets FITID, the day key and then 003.
							// Past 999 rows on one day, D3 lets the suffix grow beyond three
							// digits.
							row["FITID"] = string.Format("FITID{0}{1}", key, records[key].ToString("D3"));
							desc = csvRow[4].Trim();
							row["Payee"] = desc;
							table.Rows.Add(row);
						}
					}
					catch (Exception ex)
					{
						// A line with fewer than seven fields, a bad amount or a malformed quoted
						// field lands here. That line is dropped and parsing continues.
						ProjectData.SetProjectError(ex);
						if (errors.ContainsKey(ex.Message))
						{
							checked
							{
								errors[ex.Message]++;
							}
						}
						else
						{
							errors.Add(ex.Message, 1);
						}
						ProjectData.ClearProjectError();
					}
				}
			}
			finally
			{
				if (csv != null)
				{
					csv.Dispose();
				}
			}
			if (table.Rows.Count > 0)
			{
				DataRow newRow = null;
				progress.Text = "Ready ... ";
				// Only the default view is sorted, and Rows keeps file order, so the queries below
				// do their own ordering.
				table.DefaultView.Sort = "Date, FITID ASC";
				// Adds one accounts row for each distinct non-null Account and Currency pair, with
				// the pair's summed Amount as its balance.
				string[] accountNames = table.Rows.Cast<DataRow>().Where(x => !Information.IsDBNull(x["Account"])).Select(x => Conversions.ToString(x["Account"])).ToArray().Distinct().ToArray();
				foreach (string acct in accountNames)
				{
					string[] accountCurrencies = table.Rows.Cast<DataRow>().Where(x => x["Account"].Equals(acct)).Select(x => Conversions.ToString(x["Currency"])).ToArray().Distinct().ToArray();
					foreach (string cur in accountCurrencies)
					{
						decimal amount = table.Rows.Cast<DataRow>().Where(x => Conversions.ToString(x["Account"]).Equals(acct) && Conversions.ToString(x["Currency"]).Equals(cur)).Select(x => Conversions.ToDecimal(x["Amount"]))
							.Sum();
						newRow = accounts.NewRow();
						newRow.ItemArray = new object[5] { acct, acct, "Current Account", cur, amount };
						accounts.Rows.Add(newRow);
					}
				}
				List<DateTime> dates = (from q in table.Rows.Cast<DataRow>()
									   where !Information.IsDBNull(q["Date"])
									   select Conversions.ToDate(q["Date"])
					into q
									   orderby q
									   select q).Cast<DateTime>().ToList();
				List<string> currencies = (from q in table.Rows.Cast<DataRow>()
										   where !Information.IsDBNull(q["Currency"])
										   select Conversions.ToString(q["Currency"]) into q
										   select q).ToArray().Distinct().ToList();
				// When all currency-bearing rows share one currency that differs from the
				// caller's, it becomes primary. With zero currencies or several, the argument
				// stands.
				if (currencies.Count == 1 && !currencies.First().Equals(currency))
				{
					currency = currencies.First();
				}
				GC.WaitForPendingFinalizers();
				GC.Collect();
				// Every added row has a Date, so dates is non-empty here. multiCurrency is true
				// when the row currencies plus the primary one give more than one distinct value.
				return new Dictionary<string, object>
				{
					{ "startDate", dates.First() },
					{ "endDate", dates.Last() },
					{ "rates", null },
					{ "acType", "CR" },
					{ "priCur", currency },
					{
						"multiCurrency",
						(currencies.Union(new string[1] { currency }).Distinct().Count() > 1)
					},
					{ "accountNumber", null }
				};
			}
			// This is reached only when no row loaded. The first five distinct messages are shown,
			// and any failure to display the dialog is swallowed.
			if (errors.Keys.Count > 0)
			{
				string[] messages = errors.Keys.ToArray();
				try
				{
					MessageBox.Show(string.Format("{0}{1}{2}{3}{4}", "The following errors occured:", "\r\n", "\r\n", string.Join("\r\n", messages.Take(5)), "\r\n"), "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					ProjectData.ClearProjectError();
				}
			}
			// Null tells the caller that nothing was imported.
			return null;
		}

		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			// The button has a fixed 140 by 35 size with AutoSize off, and its Tag holds the
			// required version argument as a string.
			return new ToolStripButton
			{
				Text = "USAA (CL)",
				DisplayStyle = ToolStripItemDisplayStyle.Text,
				Tag = Conversions.ToString(args["version"]),
				Size = new Size(140, 35),
				AutoSize = false,
				ForeColor = Color.Transparent,
				AutoToolTip = false
			};
		}
	}
}
