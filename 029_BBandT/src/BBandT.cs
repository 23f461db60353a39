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

/// <summary>
/// Statement importer that turns one bank export file into transaction rows plus a single default
/// checking account entry.
/// </summary>
public class BBandT
  : IBasicInterface
{
    public BBandT()
    {
    }

    /// <summary>
    /// Clears both the transaction and account tables first, so each call replaces earlier content;
    /// returns null when no row parsed.
    /// </summary>
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
      DataTable dataTable = (DataTable) args["table"];
      string path = Conversions.ToString(args["filePath"]);
      string currency = Conversions.ToString(args["currency"]);
      DataTable accounts = (DataTable) args["accounts"];
      string str1 = Conversions.ToString(args["defAccount"]);
      ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
      Dictionary<DateTime, int> dictionary = new Dictionary<DateTime, int>();
      DataTable cachePayeeTable = (DataTable) args["payeeTable"];
      Dictionary<string, double> accountBalances = (Dictionary<string, double>) args["balances"];
      dataTable.Rows.Clear();
      accounts.Rows.Clear();
      string[] source1 = (string[]) null;
      DataRow DataRow1 = null;
      DateTime result1 = DateTime.MinValue;
      Dictionary<string, int> errors = new Dictionary<string, int>();
      DateTime dateTime = DateTime.MinValue;
      CultureInfo specificCulture = CultureInfo.CreateSpecificCulture("en-US");
      decimal num = 0.0M;
      // The delimiter is chosen by a separate full pass over the file before parsing starts, so
      // the file is read twice.
      using (TextFieldParser textFieldParser = new TextFieldParser(path, Encoding.Default)
        {
          HasFieldsEnclosedInQuotes = true,
          Delimiters = new string[1]
          {
            DetectDelimiter(path)
          }
        })
      {
        while (!textFieldParser.EndOfData)
        {
          try
          {
            source1 = textFieldParser.ReadFields();
            // Rows whose first field is not a date in en-US or the current culture are skipped
            // silently, which drops header and summary lines.
            if (DateTime.TryParse(Strings.Trim(source1[0]), (IFormatProvider) specificCulture, DateTimeStyles.None, out result1) || DateTime.TryParse(Strings.Trim(source1[0]), (IFormatProvider) CultureInfo.CurrentCulture, DateTimeStyles.None, out result1))
            {
              try
              {
                Strings.Trim(Strings.Trim(source1[4])).Trim('(').Trim(')');
                // Counts rows per date so each FITID is unique within a day, e.g. the third row on
                // 2 March 2023 gets FITID20230302003.
                if (dictionary.ContainsKey(result1))
                {
                  checked { dictionary[result1] = dictionary[result1] + 1; }
                }
                else
                  dictionary.Add(result1, 1);
                DataRow1 = dataTable.NewRow();
                DataRow1["Date"] = (object) result1;
                DataRow1["FITID"] = (object) ("FITID" + Strings.Format((object) result1, "yyyyMMdd") + dictionary[result1].ToString("D3"));
                // Parentheses mark a negative amount, so "(12.50)" becomes -12.5; an amount that
                // holds no digits is reported as an error for the row.
                if (!source1[4].Any(char.IsDigit))
                  throw new FormatException("Amount is not a valid number.");
                DataRow1["Amount"] = (object) (CurrencyToDouble(Strings.Trim(source1[4]), specificCulture) * (source1[4].Contains("(") ? -1.0 : 1.0));
                // Only CREDIT, DEBIT and CHECK are kept from column 1; any other type is derived
                // from the amount's sign, with zero counting as DEBIT.
                DataRow1["TRNTYPE"] = (object) (!((IEnumerable<string>) new string[3]
                {
                  "CREDIT",
                  "DEBIT",
                  "CHECK"
                }).Contains<string>(Strings.Trim(Strings.UCase(source1[1]))) ? (Conversions.ToDecimal(DataRow1["Amount"]) > 0M ? "CREDIT" : "DEBIT") : Strings.Trim(Strings.UCase(source1[1])));
                // Column 2 is stored as the reference only for cheque rows.
                if (Conversions.ToString(DataRow1["TRNTYPE"]).Equals("CHECK") && !string.IsNullOrEmpty(Strings.Trim(source1[2])))
                  DataRow1["Reference"] = (object) Strings.Trim(source1[2]);
                DataRow1["Currency"] = (object) currency;
                DataRow1["Account"] = (object) str1;
                DataRow1["Memo"] = (object) Strings.Trim(source1[3]);
                // The balance in column 5 is taken from the row with the strictly latest date;
                // with several rows on that date the first one read wins.
                if (result1.ToOADate() > dateTime.ToOADate())
                {
                  dateTime = result1;
                  num = new Decimal(CurrencyToDouble(Strings.Trim(source1[5]), specificCulture) * (source1[5].Contains("(") ? -1.0 : 1.0));
                }
                dataTable.Rows.Add(DataRow1);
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
      if (dataTable.Rows.Count == 0)
      {
        progress.Text = "ERROR: File does not contain any transactions.";
        return null;
      }
      DataRow dataRow = accounts.NewRow();
      // Account row order is number, name, type, currency, latest balance, and a trailing flag of
      // 1.
      dataRow.ItemArray = new object[6]
      {
        (object) str1,
        (object) str1,
        (object) "Current / Checking",
        (object) currency,
        (object) num,
        (object) 1
      };
      accounts.Rows.Add(dataRow);
      // Sorting by Date then FITID keeps same-day rows in file order, since the per-day counter
      // rises with each row.
      dataTable.DefaultView.Sort = "Date, FITID ASC";
      progress.Text = "Ready ...";
      if (errors.Count > 0)
      {
        StringBuilder messageText = new StringBuilder();
        Array.ForEach<string>(errors.Keys.ToArray<string>(), (Action<string>) (x => messageText.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n")));
        MessageBox.Show(messageText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        messageText.Length = 0;
      }
      // Column index 1 is read as the date here, so the table schema must keep Date second.
      List<DateTime> list2 = dataTable.Rows.Cast<object>().Select<object, DateTime>((Func<object, DateTime>) (x => Conversions.ToDate(((DataRow) x)[1]))).OrderBy<DateTime, DateTime>((Func<DateTime, DateTime>) (q => q)).ToList<DateTime>();
      // Every row gets the same currency, so multiCurrency is false unless rows already carried a
      // different value.
      string[] source2 = dataTable.Rows.Cast<object>().Where<object>((Func<object, bool>) (x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow) x)["Currency"])))).Select<object, string>((Func<object, string>) (x => Conversions.ToString(((DataRow) x)["Currency"]))).ToList<string>().Distinct<string>().ToArray<string>();
      Dictionary<string, object> dictionary3 = new Dictionary<string, object>();
      dictionary3.Add("startDate", (object) list2.First<DateTime>());
      dictionary3.Add("endDate", (object) list2.Last<DateTime>());
      dictionary3.Add("acType", (object) "CR");
      dictionary3.Add("multiCurrency", (object) (source2.Count<string>() > 1));
      dictionary3.Add("priCur", (object) currency);
      dictionary3.Add("accountNumber", (object) null);
      return dictionary3;
    }

    public ToolStripButton GetButton(Dictionary<string, object> args)
    {
      ToolStripButton local = new ToolStripButton();
      local.Text = "BB and T (US)";
      local.DisplayStyle = ToolStripItemDisplayStyle.Text;
      local.Tag = (object) Conversions.ToString(args["version"]);
      // AutoSize is turned off so the fixed 140 by 35 size holds.
      local.Size = new Size(140, 35);
      local.AutoSize = false;
      local.ForeColor = Color.Transparent;
      local.AutoToolTip = false;
      return local;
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
        int num = CurrencyString.Length - 1;
        for (int index = 0; index <= num; ++index)
        {
          if (Operators.CompareString(Conversions.ToString(CurrencyString[index]), ",", false) == 0 | Operators.CompareString(Conversions.ToString(CurrencyString[index]), ".", false) == 0 | CurrencyString[index] == '-' | Operators.CompareString(Conversions.ToString(CurrencyString[index]), "0", false) >= 0 & Operators.CompareString(Conversions.ToString(CurrencyString[index]), "9", false) <= 0)
            stringBuilder.Append(CurrencyString[index]);
        }
      }
      double result;
      if (!double.TryParse(stringBuilder.ToString(), NumberStyles.Any, (IFormatProvider) cult, out result))
        result = -1.0;
      return result;
    }

    private static string DetectDelimiter(string filepath)
    {
      Dictionary<string, int> dictionary1 = new Dictionary<string, int>();
      dictionary1.Add("cm", 0);
      dictionary1.Add("tb", 0);
      dictionary1.Add("sc", 0);
      string str = null;
      using (StreamReader streamReader = new StreamReader(filepath))
      {
        while (!streamReader.EndOfStream)
        {
          try
          {
            str = streamReader.ReadLine();
            dictionary1["cm"] = checked(dictionary1["cm"] + str.Split(new char[1]
            {
              ','
            }).Count<string>());
            dictionary1["tb"] = checked(dictionary1["tb"] + str.Split(new char[1]
            {
              '\t'
            }).Count<string>());
            dictionary1["sc"] = checked(dictionary1["sc"] + str.Split(new char[1]
            {
              ';'
            }).Count<string>());
          }
          catch (Exception ex)
          {
            ProjectData.SetProjectError(ex);
            ProjectData.ClearProjectError();
          }
        }
      }
      // On a tie the later entry wins, so the order is comma, then tab, then semicolon; a file
      // with no separators at all resolves to semicolon.
      KeyValuePair<string, int> keyValuePair = dictionary1.Aggregate<KeyValuePair<string, int>>((l, r) => l.Value <= r.Value ? r : l);
      string key = keyValuePair.Key;
      if (key.Equals("sc"))
        return ";";
      return key.Equals("tb") ? "\t" : ",";
    }
}
