/*
 * Imports a comma-separated bank export into the caller's transaction and account tables, and
 * reports the statement period and currency. LoadFile takes its inputs from the args dictionary
 * and clears both tables. It turns each record dated in field 0 into a transaction, and treats the
 * first other record as a summary of account, period and balance. A record that fails is counted
 * by its error message, and the import goes on.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Globalization;
using System.Linq;

namespace PNCBankUS
{
	public class PNCBankUS : IBasicInterface
	{
		public Dictionary<string, Object> LoadFile(Dictionary<string, Object> args)
		{
			DataTable T = (DataTable)args["table"];
			string sFile = Conversions.ToString(args["filePath"]);
			string cur = Conversions.ToString(args["currency"]);
			DataTable accounts = (DataTable)args["accounts"];
			string dtFormat = Conversions.ToString(args["dateFormat"]);
			string defAc = Conversions.ToString(args["defAccount"]);
			ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
			// Counts how often each raw FITID appears, so repeated IDs can be made unique.
			Dictionary<string, int> FITIDList = new Dictionary<string, int>();
			DataTable payees = (DataTable)args["payeeTable"];
			DateTime startDate = DateTime.Now;
			var errList = new Dictionary<String, int>();
			double balance = 0;

			T.Rows.Clear();
			accounts.Rows.Clear();

			// Read Transactions
			string[] Record;
			CultureInfo culture = CultureInfo.GetCultureInfo("en-US");
			using (TextFieldParser parser = new TextFieldParser(sFile, System.Text.Encoding.GetEncoding(1252)))
			{
				parser.HasFieldsEnclosedInQuotes = true;
				parser.Delimiters = new string[] { "," };
				List<DateTime> dates = new List<DateTime>();
				while ((parser.EndOfData == false))
				{
					try
					{
						Record = parser.ReadFields();
						// A date in field 0 marks a transaction; "Default" accepts M/d/yyyy or
						// M/dd/yyyy, otherwise only the given format.
						if (DateTime.TryParseExact(Record[0].Trim(), (dtFormat ?? "") == ("Default" ?? "") ? new string[] { "M/d/yyyy", "M/dd/yyyy" } : new string[] { dtFormat }, culture, DateTimeStyles.None, out startDate))
						{
							DataRow row = T.NewRow();
							row["Date"] = startDate;
							
							// Currency style allows symbols, thousands separators and parentheses
							// under en-US rules, so "($1,234.50)" parses as -1234.5.
							row["Amount"] = double.Parse(Record[1].Trim(), System.Globalization.NumberStyles.Currency, culture);
							row["TRNTYPE"] = (new[]{"DEBIT", "CREDIT"}.Contains(Record[5].Trim()) ? Record[5].Trim() : "DEBIT");
							row["Memo"] = string.Format("{0}", Record[2].Trim()).Trim();
							row["Payee"] = string.Format("{0}", Record[3].Trim()).Trim();
							if (FITIDList.ContainsKey(Record[4].Trim()))
								FITIDList[Record[4].Trim()] = FITIDList[Record[4].Trim()] + 1;
							else
								FITIDList.Add(Record[4].Trim(), 1);
							// The first occurrence keeps its ID; later ones get the count appended
							// as three digits, so a third "A1" becomes "A1003".
							row["FITID"] = FITIDList[Record[4].Trim()] == 1 ? Record[4].Trim() : string.Format("{0}{1:D3}", Record[4].Trim(), FITIDList[Record[4].Trim()]);

							T.Rows.Add(row);
						}
						else if (dates.Count == 0)
						{
							// Only the first summary row is used, since later ones find the period read. It
							// sets the period and balance before the account, so a header keeps the default one.
							dates.Add(DateTime.ParseExact(Record[1].Trim(), new string[] { "M/d/yyyy", "M/dd/yyyy" }, culture, DateTimeStyles.None));
							dates.Add(DateTime.ParseExact(Record[2].Trim(), new string[] { "M/d/yyyy", "M/dd/yyyy" }, culture, DateTimeStyles.None));
							balance = double.Parse(Record[4].Trim(), culture);
							defAc = Record[0].Trim();
							T.Columns["Account"].DefaultValue = defAc;
						}
					}
					catch (Exception ex)
					{
						// A short line or unparsable amount lands here and is skipped.
						if (errList.ContainsKey(ex.Message))
							errList[ex.Message] += 1;
						else
							errList.Add(ex.Message, 1);
					}
				}
							if (T.Rows.Count > 0)
							{
								DataRow rowAc = accounts.NewRow();
								// Fills columns by position: the account string twice, a checking
								// type, currency, the summary balance (0 if none was read) and 1.
								rowAc.ItemArray = new object[] {
										defAc,
										defAc,
										"Current / Checking",
										cur,
										balance,
										1
								};
								accounts.Rows.Add(rowAc);

								// Check for multiple currency
								List<string> curList = T.Rows.Cast<object>().Where(x => (Information.IsDBNull(((DataRow)x)["Currency"]) == false)).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToArray<string>().Distinct().ToList();
								if (curList.Count == 1)
								{
									if (curList.First().Equals(cur) == false)
										cur = curList.First();
								}

								GC.WaitForPendingFinalizers();
								GC.Collect();
								var ret1 = new Dictionary<String, Object>();
								// After a summary row the period is the first and last of dates;
								// otherwise it is the earliest and latest transaction date.
								ret1.Add("startDate", dates.DefaultIfEmpty(T.Rows.Cast<DataRow>().Min(x => (DateTime)x["Date"])).First());
								ret1.Add("endDate", dates.DefaultIfEmpty(T.Rows.Cast<DataRow>().Max(x => (DateTime)x["Date"])).Last());
								ret1.Add("rates", null);
								ret1.Add("acType", "CR");
								ret1.Add("priCur", cur);
								// True when the row currencies plus the primary one make more than
								// one value.
								ret1.Add("multiCurrency", curList.Union(new[] {
										cur
								}).Distinct().Count() > 1);
								ret1.Add("accountNumber", null);
								return ret1;
							}
							else if (errList.Keys.Count > 0)
							{
								try
								{
									// Only the first five distinct messages are shown, and a
									// failure to show the box is ignored.
									MessageBox.Show(string.Format("The following errors occured:{0}{1}{2}{3}", "\r\n", "\r\n", string.Join("\r\n", errList.Keys.ToArray().Take(5)), "\r\n"), "Error parsing file.", MessageBoxButtons.OK, MessageBoxIcon.Error);
								}
								catch (Exception)
								{

								}
							}
			}

							return null;


		}


		public ToolStripButton GetButton(Dictionary<string, Object> args)
		{
			// A text-only button at a fixed 140 by 35 size, with the version kept in Tag.
			return new ToolStripButton {
				Text = "PNC Bank (US)",
				DisplayStyle = ToolStripItemDisplayStyle.Text,
				Tag = Conversions.ToString(args["version"]),
				Size = new System.Drawing.Size(140, 35),
				AutoSize = false,
				ForeColor = System.Drawing.Color.Transparent,
				AutoToolTip = false
			};
		}
	}
}
