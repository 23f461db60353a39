/*
 * Loads a delimited bank statement export into caller-supplied DataTables and returns a summary of
 * it. LoadFile first asks DetectDelimiter which separator the file uses. It then turns every
 * record whose second field parses as a date into a transaction row, tracks a per-account balance
 * in the caller's dictionary, and counts failures by message instead of stopping. Afterwards it
 * adds one account row per distinct account, shows any collected errors in one message box, and
 * returns the date range and currency facts.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace AIBIE
{
	public class AIBIE : IBasicInterface
	{
		#region Implementation of IBasicInterface

		/// <summary>
		/// Reads its inputs by fixed keys from args, so a missing key or a value of the wrong type
		/// throws before any parsing starts.
		/// </summary>
		public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
		{
			DataTable table = (DataTable) args["table"];
			string filepath = Conversions.ToString(args["filePath"]);
			string currency = Conversions.ToString(args["currency"]);
			DataTable accounts = (DataTable) args["accounts"];
			string defaultAccount = Conversions.ToString(args["defAccount"]);
			var progress = (ToolStripStatusLabel) args["progress"];
			// Counts rows per day so each row's FITID gets a per-day sequence number.
			Dictionary<DateTime, int> fitIDDictionary = new Dictionary<DateTime, int>();
			DataTable payeeTable = (DataTable) args["payeeTable"];

			Dictionary<string, double> balances = (Dictionary<string, double>) args["balances"];

			// Both tables are emptied so a reload replaces the old data, but the balances
			// dictionary is left as passed in.
			table.Rows.Clear();
			accounts.Rows.Clear();

			string[] subStr = null;
			DataRow row = null;
			var currDate = DateTime.MinValue;

			var exceptions = new Dictionary<string, int>();

			// The Balance case reads row["Account"], so this relies on Account being enumerated
			// before Balance, which holds because Dictionary keeps insertion order when nothing is
			// removed.
			var columns = new Dictionary<string, int>
			{
				{"Date", 1},
				{"Account", 0},
				{"Currency", 8},
				{"Balance", 7}
			};
			using (var oReader = new TextFieldParser(filepath, Encoding.UTF8))
			{
				oReader.HasFieldsEnclosedInQuotes = true;
				oReader.Delimiters = new[] {DetectDelimiter(filepath)};
				while (!oReader.EndOfData)
					try
					{
						subStr = oReader.ReadFields();

						// Records whose second field is not a date, such as a header, are skipped
						// without being counted as errors. A record too short to have that field
						// throws and is counted by the outer catch.
						if (DateTime.TryParse(subStr[1].Replace("\"", string.Empty).Trim(), out currDate))
							try
							{
								row = table.NewRow();
								if (fitIDDictionary.ContainsKey(currDate))
								{
									fitIDDictionary[currDate]++;
								}
								else
								{
									fitIDDictionary.Add(currDate, 1);
								}

								foreach (var column in columns.Keys)
								{
									switch (column)
									{
										case "Date":
											row[column] = currDate;
											// FITID is "FITID", the day as yyyyMMdd, and the
											// three-digit count for that day, so the second row of
											// a day ends in 002.
											row["FITID"] =
												$"FITID{Strings.Format(currDate, "yyyyMMdd")}{fitIDDictionary[currDate]:D3}";

											// Takes field 5, or field 6 when field 5 is empty, and
											// negates it when field 9 is one of the four debit
											// kinds. For example, field 5 empty, field 6 "12.50"
											// and type "ATM" gives -12.50.
											row["Amount"] = decimal.Multiply(
												decimal.Parse(subStr[string.IsNullOrEmpty(subStr[5]) ? 6 : 5]),
												new[] {"Bill Payment", "Debit", "ATM", "Direct Debit"}.Contains(subStr[9].Trim())
													? -1
													: 1);

											// ATM and Direct Debit keep their own types; any other
											// row is CREDIT when positive and DEBIT when zero or
											// negative.
											row["TRNTYPE"] = new[] {"ATM", "Direct Debit"}.Contains(subStr[9].Trim())
												? subStr[9].Trim().Equals("ATM") ? "ATM" : "DIRECTDEBIT"
												: Conversions.ToDecimal(row["Amount"]) > decimal.Zero
													? "CREDIT"
													: "DEBIT";

											// For these prefixed descriptions, the payee is the
											// text after the first hyphen or after "D/D", so
											// "VDP-SHOP" gives "SHOP". The reference is built from
											// fields 3 and 4.
											if (subStr[2].StartsWith("VDA-") ||
											    subStr[2].StartsWith("VDC-") ||
											    subStr[2].StartsWith("VDP-") ||
											    subStr[2].StartsWith("D/D"))
											{
												row["Memo"] = ($"{(string.IsNullOrEmpty(subStr[2].Trim()) ? string.Empty : subStr[2].Trim())} " +
												              $"{(string.IsNullOrEmpty(subStr[3].Trim()) ? string.Empty : subStr[3].Trim())} " +
												              $"{(string.IsNullOrEmpty(subStr[4].Trim()) ? string.Empty : subStr[4].Trim())}").Trim();
												row["Payee"] = subStr[2].Substring(subStr[2].StartsWith("D/D")
													? 3
													: subStr[2].IndexOf('-') + 1).Trim();
												row["Reference"] = ($"{(string.IsNullOrEmpty(subStr[3].Trim()) ? string.Empty : subStr[3].Trim())} " +
												                   $"{(string.IsNullOrEmpty(subStr[4].Trim()) ? string.Empty : subStr[4].Trim())}").Trim();
											}
											else
											{
												row["Memo"] = ($"{(string.IsNullOrEmpty(subStr[2].Trim()) ? string.Empty : subStr[2].Trim())} " +
												              $"{(string.IsNullOrEmpty(subStr[3].Trim()) ? string.Empty : subStr[3].Trim())} " +
												              $"{(string.IsNullOrEmpty(subStr[4].Trim()) ? string.Empty : subStr[4].Trim())}").Trim();
												// Otherwise the payee is taken from field 3 alone.
												row["Payee"] = subStr[3].Trim();
											}

											break;
										case "Account":
										case "Currency":
											row[column] = subStr[columns[column]].Trim();
											break;
										case "Balance":
											// Each dated record overwrites the entry, so an
											// account ends with the balance column of its last
											// record in file order.
											if (balances.ContainsKey(Conversions.ToString(row["Account"])))
											{
												balances[Conversions.ToString(row["Account"])] =
													double.Parse(subStr[columns[column]]);
											}
											else
											{
												balances.Add(Conversions.ToString(row["Account"]),
													double.Parse(subStr[columns[column]]));
											}

											break;
									}
								}

								// The row is added only if every column succeeded; any exception
								// above discards the row and only records the message.
								table.Rows.Add(row);
							}
							catch (Exception exception)
							{
								// Errors are grouped by message text with a count, so repeated
								// failures show once in the final dialog.
								if (exceptions.ContainsKey(exception.Message))
								{
									exceptions[exception.Message] += 1;
								}
								else
								{
									exceptions.Add(exception.Message, 1);
								}

								continue;
							}
					}
					catch (Exception exception)
					{
						if (exceptions.ContainsKey(exception.Message))
						{
							exceptions[exception.Message] += 1;
						}
						else
						{
							exceptions.Add(exception.Message, 1);
						}

						continue;
					}
			}

			// A null return together with this status text tells the caller nothing was loaded.
			if (table.Rows.Count == 0)
			{
				progress.Text = "ERROR: File does not contain any transactions.";
				return null;
			}

			string[] distinctAccounts = table.Rows.Cast<object>().Select(x => (DataRow) x).Where(x => !Information.
				IsDBNull(x["Account"])).Select(x => Conversions.ToString(x["Account"])).Distinct().ToArray();

			foreach (string distinctAccount in distinctAccounts)
				try
				{
					DataRow accountrow = accounts.NewRow();
					// The values must follow the accounts table's column order. An account with no
					// balance entry throws KeyNotFoundException, which is counted like any other
					// error.
					accountrow.ItemArray = new object[]
					{
						distinctAccount, distinctAccount, "Current / Checking", currency,
						balances[distinctAccount], 1
					};

					accounts.Rows.Add(accountrow);
				}
				catch (Exception exception)
				{
					if (exceptions.ContainsKey(exception.Message))
					{
						exceptions[exception.Message] += 1;
					}
					else
					{
						exceptions.Add(exception.Message, 1);
					}

					continue;
				}

			// Sorts the view by date and then FITID, which keeps rows in their in-file order
			// within a day.
			table.DefaultView.Sort = "Date, FITID ASC";
			progress.Text = "Ready ...";
			if (exceptions.Count > 0)
			{
				var messageText = new StringBuilder();
				Array.ForEach(exceptions.Keys.ToArray(), x =>
					messageText.Append(x + " (" + Conversions.ToString(exceptions[x]) + ")\r\n"));

				MessageBox.Show(messageText.ToString(), @"Errors loading file.",
					MessageBoxButtons.OK, MessageBoxIcon.Information);
				messageText.Length = 0;
			}

			// Reads the column at index 1 as the date. The earlier empty check guarantees First
			// and Last have rows to work on.
			List<DateTime> dates = table.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow) x)[1])).
				OrderBy(q => q).ToList();
			// Only non-null currencies count, so multiCurrency is true when at least two distinct
			// codes appear.
			string[] currencies = table.Rows.Cast<object>().Where(x => !Information.IsDBNull(((DataRow) x)["Currency"]))
				.Select(x => Conversions.ToString(((DataRow) x)["Currency"])).ToList().Distinct().ToArray();

			return new Dictionary<string, object>
			{
				{"startDate", dates.First()},
				{"endDate", dates.Last()},
				{"acType", "CR"},
				{"multiCurrency", currencies.Count() > 1},
				{"priCur", currency},
				{"accountNumber", null}
			};
		}

		/// <summary>
		/// The version from args is stored in Tag; the size is fixed because AutoSize is off.
		/// </summary>
		public ToolStripButton GetButton(Dictionary<string, object> args)
		{
			return new ToolStripButton
			{
				Text = @"AIB (IE)",
				DisplayStyle = ToolStripItemDisplayStyle.Text,
				Tag = Conversions.ToString(args["version"]),
				Size = new Size(140, 35),
				AutoSize = false,
				ForeColor = Color.Transparent,
				AutoToolTip = false
			};
		}

		#endregion

		/// <summary>
		/// Splits every line on each candidate and sums the piece counts, so a line without that
		/// character still adds 1. The largest total wins. On a tie the later entry wins, so for
		/// the line "a,b;c" (comma 2, tab 1, semicolon 2) the result is a semicolon.
		/// </summary>
		private static string DetectDelimiter(string filepath)
		{
			var delimiters = new Dictionary<string, int>
			{
				{"cm", 0},
				{"tb", 0},
				{"sc", 0}
			};

			string fields = null;
			using (var oReader = new StreamReader(filepath))
			{
				while (!oReader.EndOfStream)
					try
					{
						fields = oReader.ReadLine();
						delimiters["cm"] = delimiters["cm"] + fields.Split(new[] {','}).ToArray().Count();
						delimiters["tb"] = delimiters["tb"] + fields.Split(new[] {'\t'}).ToArray().Count();
						delimiters["sc"] = delimiters["sc"] + fields.Split(new[] {';'}).ToArray().Count();
					}
					catch (Exception exception)
					{
						continue;
					}
			}

			switch (delimiters.Aggregate((l, r) => l.Value > r.Value ? l : r).Key)
			{
				case "sc":
					return (";");
				case "tb":
					return ("\t");
				default:
					return (",");
			}
		}
	}

	/// <summary>
	/// Contract each bank importer implements: LoadFile fills the passed tables, and GetButton
	/// supplies the toolbar entry.
	/// </summary>
	public interface IBasicInterface
	{
		Dictionary<string, object> LoadFile(Dictionary<string, object> args);
		ToolStripButton GetButton(Dictionary<string, object> args);
	}
}
