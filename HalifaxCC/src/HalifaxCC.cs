using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;

namespace HalifaxCC
{
  /// <summary>
  /// Plug-in that loads a Halifax UK credit card CSV statement into the host's transaction and
  /// account tables.
  /// </summary>
  public class HalifaxCC : IBasicInterface
  {
    /// <summary>
    /// Clears both host tables first. Returns null when no row could be loaded; otherwise returns
    /// the date range and account metadata.
    /// </summary>
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
      DataTable table = (DataTable) args["table"];
      string filePath = Conversions.ToString(args["filePath"]);
      string currency = Conversions.ToString(args["currency"]);
      DataTable dataTable1 = (DataTable) args["accounts"];
      string defAccount = Conversions.ToString(args["defAccount"]);
      ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
      Dictionary<string, double> dictionary1 = (Dictionary<string, double>) args["balances"];
      Dictionary<string, int> dictionary2 = new Dictionary<string, int>();
      { var withBlock = dictionary2;
        withBlock.Add("Amount", 4);
        withBlock.Add("Memo", 3);
        withBlock.Add("FITID", 2); }
      // Counts rows per date so each transaction gets a sequence number within its day.
      Dictionary<DateTime, int> dictionary3 = new Dictionary<DateTime, int>();
      table.Rows.Clear();
      dataTable1.Rows.Clear();
      Dictionary<string, int> errors = new Dictionary<string, int>();
      string[] strArray = (string[]) null;
      DataRow row = (DataRow) null;
      DateTime result1 = DateTime.MinValue;
      DateTime result2 = DateTime.MinValue;
      // Quoted fields may contain commas, so quote handling is on.
      TextFieldParser textFieldParser = new TextFieldParser(filePath) { HasFieldsEnclosedInQuotes = true, Delimiters = new string[1]{ "," } };
      try
      {
        while (!textFieldParser.EndOfData)
        {
          progress.Text = "Loading Halifax CC CSV file .... line: " + Conversions.ToString(textFieldParser.LineNumber);
          strArray = textFieldParser.ReadFields();
          // Lines whose first field is not a d/M/yyyy date are skipped without being reported,
          // which is how header and blank lines drop out.
          if (DateTime.TryParseExact(strArray[0].Trim(), "d/M/yyyy", (IFormatProvider) CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out result1))
          {
            // The counter advances before the amount is parsed, so a row that fails later still
            // uses up its sequence number.
            if (dictionary3.ContainsKey(result1))
              ++dictionary3[result1];
            else
              dictionary3.Add(result1, 1);
            try
            {
              // Statement amounts are negated, so a charge of 12.50 is stored as -12.5. en-GB
              // parsing accepts the pound sign and thousands separators.
              double num1 = double.Parse(strArray[4], NumberStyles.Any, (IFormatProvider) CultureInfo.GetCultureInfo("en-GB")) * -1.0;
              row = table.NewRow();
              row["Date"] = (object) result1;
              if (table.Columns.Contains("valueDate"))
                row["valueDate"] = DateTime.TryParseExact(strArray[1].Trim(), "d/M/yyyy", (IFormatProvider) CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out result2) ? (object) result2 : (object) DateTime.MinValue;
              // The date plus a three-digit daily counter form the ID. The seventh row on a date
              // ends in "007". A date with more than 999 rows gives a longer suffix.
              row["FITID"] = (object) string.Format("FITID{0:yyyyMMdd}{1:D3}", (object) result1, (object) dictionary3[result1]);
              if (!string.IsNullOrEmpty(strArray[2].Trim()))
                row["Reference"] = (object) strArray[2].Trim();
              if (!string.IsNullOrEmpty(strArray[3].Trim()))
                row["Memo"] = (object) strArray[3].Trim();
              if (!string.IsNullOrEmpty(strArray[3].Trim()))
                row["Payee"] = (object) strArray[3].Trim();
              row["Amount"] = (object) num1;
              // Only a strictly positive amount is a CREDIT. Zero counts as a DEBIT.
              row["TRNTYPE"] = decimal.Compare(Conversions.ToDecimal(row["Amount"]), Decimal.Zero) > 0 ? (object) "CREDIT" : (object) "DEBIT";
              row["Rate"] = (object) 1;
              row["Currency"] = (object) currency;
              row["Account"] = (object) defAccount;
              table.Rows.Add(row);
            }
            catch (Exception ex)
            {
              ProjectData.SetProjectError(ex);
              Exception exception = ex;
              // Failures are grouped by message and counted, so one bad field repeated over many
              // lines is shown once with its total.
              if (errors.ContainsKey(exception.Message))
                checked { ++errors[exception.Message]; }
              else
                errors.Add(exception.Message, 1);
              ProjectData.ClearProjectError();
            }
          }
        }
      }
      finally
      {
        if (textFieldParser != null)
          ((IDisposable) textFieldParser).Dispose();
      }
      // Checked before errors are shown, so a file where every row failed only reports that it
      // holds no transactions.
      if (table.Rows.Count == 0)
      {
        progress.Text = "ERROR: File does not contain any transactions.";
        return (Dictionary<string, object>) null;
      }
      if (errors.Count > 0)
      {
        StringBuilder builder = new StringBuilder();
        Array.ForEach<string>(errors.Keys.ToArray<string>(), (Action<string>) (x => builder.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n")));
        MessageBox.Show(builder.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        builder.Length = 0;
      }
      // One account row whose balance is the sum of all non-null amounts, in the order the host's
      // accounts table expects.
      DataRow accountRow = dataTable1.NewRow();
      accountRow.ItemArray = new object[6]
      {
        defAccount,
        defAccount,
        "Credit Card",
        currency,
        table.Rows.Cast<DataRow>().Where<DataRow>((Func<DataRow, bool>) (x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow) x)["Amount"])))).Select<DataRow, Decimal>((Func<DataRow, Decimal>) (x => Conversions.ToDecimal(((DataRow) x)["Amount"]))).Sum(),
        1
      };
      dataTable1.Rows.Add(accountRow);
      // Sorting by FITID as well keeps rows from the same day in file order.
      table.DefaultView.Sort = "Date, FITID ASC";
      // The table has at least one row at this point, so First and Last always have a value.
      List<DateTime> list = ((IEnumerable<DateTime>) table.Rows.Cast<DataRow>().Select<DataRow, DateTime>((Func<DataRow, DateTime>) (x => Conversions.ToDate(x[1]))).OrderBy<DateTime, DateTime>((Func<DateTime, DateTime>) (q => q))).ToList<DateTime>();
      progress.Text = "Ready ...";
      return new Dictionary<string, object>()
      {
        {
          "startDate",
          (object) list.First<DateTime>()
        },
        {
          "endDate",
          (object) list.Last<DateTime>()
        },
        {
          "acType",
          (object) "CC"
        },
        {
          "multiCurrency",
          (object) false
        },
        {
          "accountNumber",
          (object) null
        }
      };
    }

    /// <summary>
    /// The version from args is stored in Tag.
    /// </summary>
    public ToolStripButton GetButton(Dictionary<string, object> args) => new ToolStripButton()
    {
      Text = "Halifax CC (UK)",
      DisplayStyle = ToolStripItemDisplayStyle.Text,
      Tag = (object) Conversions.ToString(args["version"]),
      Size = new Size(140, 35),
      AutoSize = false,
      ForeColor = Color.Transparent,
      AutoToolTip = false
    };
  }
}
