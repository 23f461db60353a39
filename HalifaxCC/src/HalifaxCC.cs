/*
 * Reads a comma-delimited, quote-aware card statement into the caller's transaction table, then
 * adds one account row and reports the statement's date range. Each line whose first field parses
 * as a day/month/year date becomes a row; other lines, such as a header, are skipped without
 * counting as errors. Row failures are counted by message and shown together in one dialog after
 * parsing. The caller must supply tables whose columns match the names and positions written here.
 */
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
  public class HalifaxCC : IBasicInterface
  {
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
      DataTable table = (DataTable) args["table"];
      string filePath = Conversions.ToString(args["filePath"]);
      string currency = Conversions.ToString(args["currency"]);
      DataTable accountTable = (DataTable) args["accounts"];
      string defAccount = Conversions.ToString(args["defAccount"]);
      ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
      Dictionary<string, double> balances = (Dictionary<string, double>) args["balances"];
      Dictionary<string, int> columnIndexes = new Dictionary<string, int>();
      columnIndexes.Add("Amount", 4);
      columnIndexes.Add("Memo", 3);
      columnIndexes.Add("FITID", 2);
      // Counts rows per date so each gets a sequence number for its generated FITID; a row that
      // later fails still uses up its number.
      Dictionary<DateTime, int> rowsPerDate = new Dictionary<DateTime, int>();
      // Both tables are cleared, so each load replaces any earlier one.
      table.Rows.Clear();
      accountTable.Rows.Clear();
      Dictionary<string, int> errors = new Dictionary<string, int>();
      string[] fields = null;
      DataRow row = null;
      DateTime date = DateTime.MinValue;
      DateTime valueDate = DateTime.MinValue;
      TextFieldParser textFieldParser = new TextFieldParser(filePath) { HasFieldsEnclosedInQuotes = true, Delimiters = new string[1]{ "," } };
      try
      {
        while (!textFieldParser.EndOfData)
        {
          progress.Text = "Loading Halifax CC CSV file .... line: " + Conversions.ToString(textFieldParser.LineNumber);
          fields = textFieldParser.ReadFields();
          if (DateTime.TryParseExact(fields[0].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out date))
          {
            if (rowsPerDate.ContainsKey(date))
              ++rowsPerDate[date];
            else
              rowsPerDate.Add(date, 1);
            // A bad amount or a line with too few fields fails only its own row; the exception
            // message is tallied below.
            try
            {
              // The sign is flipped, so 12.50 in the file becomes -12.5 and is typed DEBIT;
              // NumberStyles.Any with en-GB accepts a pound sign and comma thousands separators.
              double amount = double.Parse(fields[4], NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB")) * -1.0;
              row = table.NewRow();
              row["Date"] = date;
              if (table.Columns.Contains("valueDate"))
                row["valueDate"] = DateTime.TryParseExact(fields[1].Trim(), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out valueDate) ? valueDate : DateTime.MinValue;
              // The third row on a date gets FITID, then yyyyMMdd, then 003; counts above 999 add
              // more digits.
              row["FITID"] = string.Format("FITID{0:yyyyMMdd}{1:D3}", date, rowsPerDate[date]);
              if (!string.IsNullOrEmpty(fields[2].Trim()))
                row["Reference"] = fields[2].Trim();
              if (!string.IsNullOrEmpty(fields[3].Trim()))
                row["Memo"] = fields[3].Trim();
              // The same description text fills both Memo and Payee.
              if (!string.IsNullOrEmpty(fields[3].Trim()))
                row["Payee"] = fields[3].Trim();
              row["Amount"] = amount;
              // A zero amount is typed DEBIT.
              row["TRNTYPE"] = decimal.Compare(Conversions.ToDecimal(row["Amount"]), Decimal.Zero) > 0 ? "CREDIT" : "DEBIT";
              row["Rate"] = 1;
              row["Currency"] = currency;
              row["Account"] = defAccount;
              table.Rows.Add(row);
            }
            catch (Exception ex)
            {
              ProjectData.SetProjectError(ex);
              if (errors.ContainsKey(ex.Message))
                checked { ++errors[ex.Message]; }
              else
                errors.Add(ex.Message, 1);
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
      // The null return tells the caller nothing loaded; the reason is shown only in the status
      // label.
      if (table.Rows.Count == 0)
      {
        progress.Text = "ERROR: File does not contain any transactions.";
        return null;
      }
      if (errors.Count > 0)
      {
        StringBuilder builder = new StringBuilder();
        // One line per distinct message, followed by how many rows failed with it.
        Array.ForEach(errors.Keys.ToArray(), x => builder.Append(x + " (" + Conversions.ToString(errors[x]) + ")\r\n"));
        MessageBox.Show(builder.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        builder.Length = 0;
      }
      DataRow accountRow = accountTable.NewRow();
      // Values are positional and must match the account table's six columns; the balance is the
      // sum of all non-null amounts.
      accountRow.ItemArray = new object[6]
      {
        defAccount,
        defAccount,
        "Credit Card",
        currency,
        table.Rows.Cast<DataRow>().Where(x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(x["Amount"]))).Select(x => Conversions.ToDecimal(x["Amount"])).Sum(),
        1
      };
      accountTable.Rows.Add(accountRow);
      // Only the default view is sorted; the row order in the table itself stays the same.
      table.DefaultView.Sort = "Date, FITID ASC";
      // Column index 1 is read as the date by position; the check above guarantees at least one
      // row for First and Last.
      List<DateTime> dates = table.Rows.Cast<DataRow>().Select(x => Conversions.ToDate(x[1])).OrderBy(q => q).ToList();
      progress.Text = "Ready ...";
      return new Dictionary<string, object>()
      {
        {
          "startDate",
          dates.First()
        },
        {
          "endDate",
          dates.Last()
        },
        {
          "acType",
          "CC"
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
    }

    /// <summary>
    /// The version passed in is kept in Tag.
    /// </summary>
    public ToolStripButton GetButton(Dictionary<string, object> args) => new ToolStripButton()
    {
      Text = "Halifax CC (UK)",
      DisplayStyle = ToolStripItemDisplayStyle.Text,
      Tag = Conversions.ToString(args["version"]),
      Size = new Size(140, 35),
      AutoSize = false,
      ForeColor = Color.Transparent,
      AutoToolTip = false
    };
  }
}
