/*
 * Imports a bank's delimited statement export into the caller's transaction and account tables,
 * then reports the date range it covers. LoadFile first has DetectDelimiter scan the whole file to
 * choose comma, tab or semicolon. It then reads each line with TextFieldParser and turns rows
 * whose first field is a date into transaction rows, with amounts parsed by CurrencyToDouble.
 * Failures are counted by message instead of stopping the import, and are shown together at the
 * end. GetButton supplies the toolbar entry for this importer.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;

namespace BBandT;

public class BBandT
  : IBasicInterface
{
    public BBandT()
    {
    }

    /// <summary>
    /// Needs args keys table, filePath, currency, accounts, defAccount, progress, payeeTable and
    /// balances, since each is read by indexer. It clears the transaction and account tables before
    /// loading and adds a single account row. It returns null when no transaction was read.
    /// </summary>
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
      DataTable dataTable = (DataTable) args["table"];
      string path = Conversions.ToString(args["filePath"]);
      string currency = Conversions.ToString(args["currency"]);
      DataTable accounts = (DataTable) args["accounts"];
      string defAccount = Conversions.ToString(args["defAccount"]);
      ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
      Dictionary<DateTime, int> rowsPerDate = new Dictionary<DateTime, int>();
      DataTable cachePayeeTable = (DataTable) args["payeeTable"];
      Dictionary<string, double> accountBalances = (Dictionary<string, double>) args["balances"];
      dataTable.Rows.Clear();
      accounts.Rows.Clear();
      string[] fields = null;
      DataRow transactionRow = null;
      DateTime transactionDate = DateTime.MinValue;
      Dictionary<string, int> errors = new Dictionary<string, int>();
      DateTime latestDate = DateTime.MinValue;
      CultureInfo specificCulture = CultureInfo.CreateSpecificCulture("en-US");
      decimal closingBalance = 0.0M;
      using (TextFieldParser textFieldParser = new TextFieldParser(path, Encoding.Default)
        {
          HasFieldsEnclosedInQuotes = true,
          Delimiters = new string[1]
          {
            DetectDelimiter(path)
          }
        })
      {
        // Each line is read inside its own try, so one malformed line is tallied and the loop
        // moves on to the next.
        while (!textFieldParser.EndOfData)
        {
          try
          {
            fields = textFieldParser.ReadFields();
            // The date is tried first as en-US and then in the current culture. Lines whose first
            // field is not a date, such as a header, are skipped without counting an error.
            if (DateTime.TryParse(Strings.Trim(fields[0]), specificCulture, DateTimeStyles.None, out transactionDate) || DateTime.TryParse(Strings.Trim(fields[0]), CultureInfo.CurrentCulture, DateTimeStyles.None, out transactionDate))
            {
              try
              {
                Strings.Trim(Strings.Trim(fields[4])).Trim('(').Trim(')');
                // The per-date count rises before the amount is checked, so a row that fails later
                // leaves a gap in that day's numbering.
                if (rowsPerDate.ContainsKey(transactionDate))
                {
                  checked { rowsPerDate[transactionDate] = rowsPerDate[transactionDate] + 1; }
                }
                else
                  rowsPerDate.Add(transactionDate, 1);
                transactionRow = dataTable.NewRow();
                transactionRow["Date"] = transactionDate;
                // The ID is "FITID", the date as yyyyMMdd, then the day's count padded to three
                // digits, so the third row read for a day ends in 003.
                transactionRow["FITID"] = "FITID" + Strings.Format(transactionDate, "yyyyMMdd") + rowsPerDate[transactionDate].ToString("D3");
                // Parentheses mark a negative amount, so "(12.50)" becomes -12.5; an amount that
                // holds no digits is reported as an error for the row.
                if (!fields[4].Any(char.IsDigit))
                  throw new FormatException("Amount is not a valid number.");
                transactionRow["Amount"] = CurrencyToDouble(Strings.Trim(fields[4]), specificCulture) * (fields[4].Contains("(") ? -1.0 : 1.0);
                // A type of CREDIT, DEBIT or CHECK in the second field is kept after trimming and
                // upper-casing. Any other type is taken from the sign: an amount of -12.5 under
                // type "POS" becomes DEBIT, and zero also becomes DEBIT.
                transactionRow["TRNTYPE"] = !new string[3]
                {
                  "CREDIT",
                  "DEBIT",
                  "CHECK"
                }.Contains(Strings.Trim(Strings.UCase(fields[1]))) ? (Conversions.ToDecimal(transactionRow["Amount"]) > 0M ? "CREDIT" : "DEBIT") : Strings.Trim(Strings.UCase(fields[1]));
                // A reference is stored only for CHECK rows with a non-blank third field.
                if (Conversions.ToString(transactionRow["TRNTYPE"]).Equals("CHECK") && !string.IsNullOrEmpty(Strings.Trim(fields[2])))
                  transactionRow["Reference"] = Strings.Trim(fields[2]);
                transactionRow["Currency"] = currency;
                transactionRow["Account"] = defAccount;
                transactionRow["Memo"] = Strings.Trim(fields[3]);
                // The closing balance comes from the sixth field of the row with the latest date.
                // Because the comparison is strict, the first row read for that date supplies it.
                if (transactionDate.ToOADate() > latestDate.ToOADate())
                {
                  latestDate = transactionDate;
                  closingBalance = new Decimal(CurrencyToDouble(Strings.Trim(fields[5]), specificCulture) * (fields[5].Contains("(") ? -1.0 : 1.0));
                }
                dataTable.Rows.Add(transactionRow);
              }
              catch (Exception ex)
              {
                // A row that throws here is left out of the table, and its message is counted so
                // repeats show once with a total.
                ProjectData.SetProjectError(ex);
                if (errors.ContainsKey(ex.Message))
                  errors[ex.Message] = checked(errors[ex.Message] + 1);
                else
                  errors.Add(ex.Message, 1);
                ProjectData.ClearProjectError();
              }
            }
          }
          catch (Exception ex)
          {
            ProjectData.SetProjectError(ex);
            if (errors.ContainsKey(ex.Message))
              errors[ex.Message] = checked(errors[ex.Message] + 1);
            else
              errors.Add(ex.Message, 1);
            ProjectData.ClearProjectError();
          }
        }
      }
      // With no rows there is no date range to report, so the status label shows the error and the
      // caller gets null.
      if (dataTable.Rows.Count == 0)
      {
        progress.Text = "ERROR: File does not contain any transactions.";
        return null;
      }
      DataRow accountRow = accounts.NewRow();
      // The six values are assigned by position, so the accounts table's columns must follow this
      // order.
      accountRow.ItemArray = new object[6]
      {
        defAccount,
        defAccount,
        "Current / Checking",
        currency,
        closingBalance,
        1
      };
      accounts.Rows.Add(accountRow);
      // Only the default view is sorted; the Rows collection stays in file order.
      dataTable.DefaultView.Sort = "Date, FITID ASC";
      progress.Text = "Ready ...";
      if (errors.Count > 0)
      {
        StringBuilder messageText = new StringBuilder();
        // Each distinct message becomes one line, such as "Amount is not a valid number. (3)".
        Array.ForEach(errors.Keys.ToArray(), x => messageText.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
        MessageBox.Show(messageText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        messageText.Length = 0;
      }
      // Reads the column at index 1 by position and sorts the values, so First and Last give the
      // earliest and latest dates.
      List<DateTime> dates = dataTable.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow) x)[1])).OrderBy(q => q).ToList();
      string[] currencies = dataTable.Rows.Cast<object>().Where(x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow) x)["Currency"]))).Select(x => Conversions.ToString(((DataRow) x)["Currency"])).ToList().Distinct().ToArray();
      Dictionary<string, object> result = new Dictionary<string, object>();
      result.Add("startDate", dates.First());
      result.Add("endDate", dates.Last());
      result.Add("acType", "CR");
      result.Add("multiCurrency", currencies.Count() > 1);
      result.Add("priCur", currency);
      result.Add("accountNumber", null);
      return result;
    }

    public ToolStripButton GetButton(Dictionary<string, object> args)
    {
      ToolStripButton button = new ToolStripButton();
      button.Text = "BB and T (US)";
      button.DisplayStyle = ToolStripItemDisplayStyle.Text;
      // The Tag carries the version string passed in by the caller.
      button.Tag = Conversions.ToString(args["version"]);
      button.Size = new Size(140, 35);
      button.AutoSize = false;
      button.ForeColor = Color.Transparent;
      button.AutoToolTip = false;
      return button;
    }

    /// <summary>
    /// Keeps only digits, commas, dots and the minus sign, so symbols and parentheses are dropped;
    /// the caller reapplies the sign of parentheses. Returns -1 when nothing parses, including on an empty string.
    /// </summary>
    private double CurrencyToDouble(string CurrencyString, CultureInfo cult)
    {
      StringBuilder stringBuilder = new StringBuilder();
      checked
      {
        int lastIndex = CurrencyString.Length - 1;
        for (int index = 0; index <= lastIndex; ++index)
        {
          // The comparisons are ordinal, so only ASCII digits pass; for example "$1,234.50" is
          // reduced to "1,234.50".
          if (Operators.CompareString(Conversions.ToString(CurrencyString[index]), ",", false) == 0 | Operators.CompareString(Conversions.ToString(CurrencyString[index]), ".", false) == 0 | CurrencyString[index] == '-' | Operators.CompareString(Conversions.ToString(CurrencyString[index]), "0", false) >= 0 & Operators.CompareString(Conversions.ToString(CurrencyString[index]), "9", false) <= 0)
            stringBuilder.Append(CurrencyString[index]);
        }
      }
      double result;
      // NumberStyles.Any with en-US accepts the kept commas as group separators, so "1,234.50"
      // parses to 1234.5.
      if (!double.TryParse(stringBuilder.ToString(), NumberStyles.Any, cult, out result))
        result = -1.0;
      return result;
    }

    /// <summary>
    /// Picks the separator that splits the most pieces across all lines. Every line adds at least
    /// one to each count, because Split never returns an empty array.
    /// </summary>
    private static string DetectDelimiter(string filepath)
    {
      Dictionary<string, int> separatorCounts = new Dictionary<string, int>();
      separatorCounts.Add("cm", 0);
      separatorCounts.Add("tb", 0);
      separatorCounts.Add("sc", 0);
      string line = null;
      using (StreamReader streamReader = new StreamReader(filepath))
      {
        while (!streamReader.EndOfStream)
        {
          try
          {
            // A line that fails is skipped, and the counts gathered so far are kept.
            line = streamReader.ReadLine();
            separatorCounts["cm"] = checked(separatorCounts["cm"] + line.Split(new char[1]
            {
              ','
            }).Count());
            separatorCounts["tb"] = checked(separatorCounts["tb"] + line.Split(new char[1]
            {
              '\t'
            }).Count());
            separatorCounts["sc"] = checked(separatorCounts["sc"] + line.Split(new char[1]
            {
              ';'
            }).Count());
          }
          catch (Exception ex)
          {
            ProjectData.SetProjectError(ex);
            ProjectData.ClearProjectError();
          }
        }
      }
      // On a tie the entry met later in the enumeration wins, because the fold keeps the
      // right-hand pair when the values are equal.
      string key = separatorCounts.Aggregate((l, r) => l.Value <= r.Value ? r : l).Key;
      if (key.Equals("sc"))
        return ";";
      // Comma is the result for "cm" and the fallback for any other key.
      return key.Equals("tb") ? "\t" : ",";
    }
}
