/*
 * Loads a comma-separated bank statement into the caller's transaction table and adds one summary
 * account row whose balance is the sum of the loaded amounts. LoadFile clears both tables, then
 * reads each line with TextFieldParser; lines whose first field is not a date in the chosen format
 * are skipped. Per-line exceptions are counted by message and shown together in one message box
 * after the file is read. It returns null when no rows were loaded, otherwise the statement's date
 * range and currency attributes. GetButton supplies the toolbar button.
 */
namespace NewcastleBS {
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
  using System.ComponentModel;
  using System.Windows.Forms;
  using System.Text;

  public class NewcastleBS : IBasicInterface {
    public NewcastleBS() {
    }

    public System.Collections.Generic.Dictionary<string, object> LoadFile(System.Collections.Generic.Dictionary<string, object> args) {
      Dictionary<string, object> fileAtts = default(Dictionary<string, object>);
      DateTime tempDate = DateTime.MinValue;
      string[] tempStrs = default(string[]);
      DataTable dt = (DataTable)args["table"];
      string filePath = Conversions.ToString(args["filePath"]);
      string currency = Conversions.ToString(args["currency"]);
      DataTable account = (DataTable)args["accounts"];
      string defAccount = Conversions.ToString(args["defAccount"]);
      ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
      // Counts the rows read so far for each date; the running count becomes the FITID suffix.
      Dictionary<DateTime, int> dateMem = new Dictionary<DateTime, int> {  };
      DataTable payee = (DataTable)args["payeeTable"];
      string dateFormat = Conversions.ToString(args["dateFormat"]);
      TextFieldParser import;
      Exception ex;
      DataRow dr = default(DataRow);
      CultureInfo uk = CultureInfo.CreateSpecificCulture("en-GB");
      // Maps each exception message to how many times it occurred, so repeated failures are
      // reported once with a count.
      Dictionary<string, int> error = new Dictionary<string, int> {  };
      int value = default;
      dt.Rows.Clear();
      account.Rows.Clear();
      tempStrs = null;
      dr = null;
      tempDate = DateTime.MinValue;
      error = new Dictionary<string, int> {  };
      uk = CultureInfo.CreateSpecificCulture("en-GB");
      value = 1;
      // Column defaults fill Account and Currency on every new row without setting them per row.
      dt.Columns["Account"].DefaultValue = defAccount;
      dt.Columns["Currency"].DefaultValue = currency;
      using (import = new Microsoft.VisualBasic.FileIO.TextFieldParser(filePath, System.Text.Encoding.Default)){
        import.HasFieldsEnclosedInQuotes = true;
        import.Delimiters = new string[] {  ","};
        while (!import.EndOfData) {
          try {
            tempStrs = import.ReadFields();
            // With "Default", dates such as 2023-1-5 or 2023-01-15 match. Non-matching lines, such
            // as a header, are dropped without an error.
            if (DateTime.TryParseExact(tempStrs[0].Trim(), Operators.CompareString(dateFormat, "Default", false) == 0 ? new string[] {  "yyyy-M-d", "yyyy-M-dd"} : new string[] {  dateFormat}, null, DateTimeStyles.None, out tempDate)) {
              if (dateMem.ContainsKey(tempDate)) {
              Dictionary<DateTime, int> dateCounts = dateMem;
              dateCounts[tempDate] = checked(checked(dateCounts[tempDate]) + 1);
              } else {
              dateMem.Add(tempDate, 1);
              }
              // A fifth field equal to "CR" keeps the amount positive. Any other value negates it,
              // and a line with fewer fields counts as a credit.
              if (tempStrs.Length >= 5) {
                value = tempStrs[4].Equals("CR") ? 1 : -1;
              } else {
                value = 1;
              }
              dr = dt.NewRow();
              dr["Date"] = tempDate;
              // For the second row on a given day, the FITID is the date as yyyyMMdd followed by
              // 002.
              dr["FITID"] = string.Format("FITID{0}{1:D3}", Strings.Format(tempDate, "yyyyMMdd"), dateMem[tempDate]);
              // Uses the en-GB currency style, so "£1,234.50" parses to 1234.5 before the sign is
              // applied.
              dr["Amount"] = (double.Parse(tempStrs[3].Trim(), NumberStyles.Currency, uk) * value);
              dr["TRNTYPE"] = value < 0 ? "DEBIT" : "CREDIT";
              dr["Memo"] = tempStrs[2].Trim();
              dt.Rows.Add(dr);
            }
          }
          catch (Exception ex1){
            ProjectData.SetProjectError(ex1);
            ex = ex1;
            if (error.ContainsKey(ex.Message)) {
            error[ex.Message] = checked(error[ex.Message] + 1);
            } else {
            error.Add(ex.Message, 1);
            }
            ProjectData.ClearProjectError();
          }
        }
      }
      // The caller receives null and sees the reason in the status label.
      if (dt.Rows.Count == 0) {
        progress.Text = "ERROR: File does not contain any transactions.";
        return null;
      }
      try {
        DataRow newRow = account.NewRow();
        // Values are assigned by position, so their order must match the account table's columns.
        object[] itemArray = new object[6];
        itemArray[0] = defAccount;
        itemArray[1] = defAccount;
        itemArray[2] = "Current / Checking";
        itemArray[3] = currency;
        itemArray[4] = dt.Rows.Cast<object>().Select(x => (DataRow)x).Sum(x => Conversions.ToDouble(x["Amount"]));
        itemArray[5] = 1;
        newRow.ItemArray = itemArray;
        account.Rows.Add(newRow);
      } catch (Exception ex1) {
          ProjectData.SetProjectError(ex1);
        ex = ex1;
        if (error.ContainsKey(ex.Message)) {
          error[ex.Message] = checked(error[ex.Message] + 1);
        } else {
          error.Add(ex.Message, 1);
        }
        ProjectData.ClearProjectError();
      }
      // Sorting by Date, then FITID, keeps same-day rows in file order.
      dt.DefaultView.Sort = "Date, FITID ASC";
      progress.Text = "Ready ...";
      if (error.Count > 0) {
        StringBuilder buildList = new StringBuilder();
        Array.ForEach(error.Keys.ToArray<string>(), x => buildList.Append(x + " (" + Conversions.ToString(error[x]) + ")\r\n"));
        MessageBox.Show(buildList.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Hand);
        buildList.Length = 0;
      }
      // Reads the date from column index 1. The list is non-empty because an empty table already
      // returned.
      List<DateTime> dateArray = dt.Rows.Cast<object>().Select(x => Conversions.ToDate(((DataRow)x)[1])).OrderBy(q => q).ToList<DateTime>();
      // The flag is true only if more than one distinct non-null Currency appears.
      string[] currencies = dt.Rows.Cast<object>().Where(x => !Information.IsDBNull(RuntimeHelpers.GetObjectValue(((DataRow)x)["Currency"]))).Select(x => Conversions.ToString(((DataRow)x)["Currency"])).ToList<string>().Distinct<string>().ToArray();
      fileAtts = new Dictionary<string, object> {  { "startDate", dateArray.First() }, { "endDate", dateArray.Last() }, { "acType", "CR" }, { "multiCurrency", currencies.Count<string>() > 1 }, { "priCur", currency }, { "accountNumber", null}};
      return fileAtts;
    }

    public ToolStripButton GetButton(Dictionary<string, object> args) {
      return new ToolStripButton { Text = "Newcastle Build Soc (UK)", DisplayStyle = ToolStripItemDisplayStyle.Text, Tag = Conversions.ToString(args["version"]), Size = new Size(140, 35), AutoSize = false, ForeColor = Color.Transparent, AutoToolTip = false };
    }
  }

  public interface IBasicInterface {
    Dictionary<string, object> LoadFile(Dictionary<string, object> args);
    ToolStripButton GetButton(Dictionary<string, object> args);
  }
}
