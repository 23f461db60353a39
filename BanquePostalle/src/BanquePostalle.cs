/*
 * Imports one Banque Postalle CSV or TSV statement, picked by the user in a file dialog, into the
 * caller's transaction, account and payee tables. LoadFile reads the header lines for account
 * number, currency, account type and balances. Once a line holds the column titles, it turns every
 * later dated line into a transaction row with a per-day FITID. It then adds one account row and
 * any new payee names, and returns a dictionary of dates, rates and balances. If the dialog is
 * cancelled or nothing can be imported, it returns null. GetButton builds the toolbar button the
 * host shows for this importer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;

namespace BanquePostalle;

public class BanquePostalle : IBasicInterface
{
    public bool ownDialog;

    public BanquePostalle()
    {
        ownDialog = true;
    }

    /// <summary>
    /// Reads args["version"] and stores it as the button's Tag; the fixed 140x35 size with AutoSize
    /// off keeps the text from resizing the button.
    /// </summary>
    public ToolStripButton GetButton(Dictionary<string, object> args) => new ToolStripButton()
    {
        Text = "Banque Postalle (FR)",
        DisplayStyle = ToolStripItemDisplayStyle.Text,
        Tag = Conversions.ToString(args["version"]),
        Size = new Size(140, 35),
        AutoSize = false,
        ForeColor = Color.Transparent,
        AutoToolTip = false
    };

    /// <summary>
    /// Expects args keys "table", "filePath", "currency", "accounts", "defAccount", "progress" and
    /// "payeeTable"; a missing key or wrong type throws before the dialog opens. The file path
    /// argument is replaced by the file chosen in the dialog.
    /// </summary>
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
        Dictionary<string, object> result;
        DataTable table = (DataTable) args["table"];
        string filePath = Conversions.ToString(args["filePath"]);
        string currency = Conversions.ToString(args["currency"]);
        DataTable accounts = (DataTable) args["accounts"];
        string accountNumber = Conversions.ToString(args["defAccount"]);
        ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
        // Counts rows seen per transaction date so each row of the same day gets the next sequence
        // number in its FITID.
        Dictionary<System.DateTime, int> rowsPerDate = new Dictionary<System.DateTime, int>();
        DataTable payeeTable = (DataTable) args["payeeTable"];
        string[] fields = null;
        DataRow transactionRow = null;
        System.DateTime transactionDate = System.DateTime.MinValue;
        List<string> payeeNames = new List<string>();
        // Maps each distinct exception message to how many rows raised it, so one bad column shows
        // once with a count instead of once per row.
        Dictionary<string, int> errors = new Dictionary<string, int>();
        System.DateTime endDate = System.DateTime.MinValue;
        // Holds statement balances keyed "EUR" or "FRF", filled from "Solde" and "prélevé au"
        // lines; Add throws if a key is added twice.
        Dictionary<string, double> balances = new Dictionary<string, double>();
        // These defaults apply when the file has no currency or type lines: a euro current
        // account.
        string accountCurrency = "EUR";
        string rate = null;
        string accountType = "CR";
        using (OpenFileDialog openFileDialog = new OpenFileDialog()
        {
            Title = "Select Banque Postalle (FR) CSV / TSV files",
            Filter = "CSV / TSV Files (*.csv, *.tsv)|*.csv;*.tsv;"
        })
        {
            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                CultureInfo fr = new CultureInfo("fr-FR");
                string label = null;
                new Dictionary<int, List<DataRow>>();
                try
                {
                    // Both caller tables are emptied as soon as the user confirms a file, so
                    // earlier data is lost even if this file then fails to parse.
                    table.Rows.Clear();
                    accounts.Rows.Clear();
                    filePath = openFileDialog.FileName;
                    // Only a path ending in "csv" (any case) is split on semicolons; every other
                    // extension, including .tsv, is split on tabs.
                    string[] delimiters = !filePath.ToLower().EndsWith("csv") ? new[]
                    {
                        "\t"
                    } : new[] { ";" };
                    string[] labelParts = null;
                    // Code page 1252 is needed so accented header text such as "Libellé" and
                    // "Numéro Compte" matches the literals below.
                    TextFieldParser textFieldParser = new TextFieldParser(filePath, Encoding.GetEncoding(1252))
                    {
                        HasFieldsEnclosedInQuotes = true,
                        Delimiters = delimiters
                    };
                    using (TextFieldParser parser = textFieldParser)
                    {
                        while (!parser.EndOfData)
                        {
                            fields = parser.ReadFields();
                            // A line counts as the column header when more than two of the four
                            // known titles appear as whole fields; every line before it is treated
                            // as account metadata.
                            if (fields.Intersect(new[]{ "Date", "Libellé", "Montant(EUROS)", "Montant(FRANCS)" }).Count() > 2)
                            {
                                // Set once when the header is met: 1 for euro accounts, otherwise
                                // the EUR balance divided by the FRF balance to five decimals,
                                // e.g. 200 / 1000 gives 0.2. If either balance was not read, the
                                // lookup throws and the outer catch ends the import.
                                if (Information.IsNothing(rate))
                                    rate = Conversions.ToString(accountCurrency.Equals("EUR") ? (object) 1 : (object) (balances["EUR"] / balances["FRF"]).ToString("N5"));
                                // This inner loop reads the rest of the file, so the outer loop
                                // never sees another metadata line after the header.
                                while (!parser.EndOfData)
                                {
                                    fields = parser.ReadFields();
                                    // A "prélevé au" line after the header only supplies balances
                                    // if no balance line came before it.
                                    if (balances.Keys.Count == 0 && fields[0].StartsWith("prélevé au"))
                                    {
                                        if (fields.Count() > 2)
                                            balances.Add("EUR", double.Parse(fields[2], fr));
                                        if (fields.Count() > 3)
                                            balances.Add("FRF", double.Parse(fields[3], fr));
                                    }
                                    else if (DateTime.TryParseExact(fields[0].Trim(), new[]{ "d/M/yyyy", "dd/MM/yyyy", "dd/M/yyyy", "d/MM/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out transactionDate))
                                    {
                                        try
                                        {
                                            transactionRow = table.NewRow();
                                            transactionRow["Account"] = accountNumber;
                                            transactionRow["Date"] = transactionDate;
                                            transactionRow["Currency"] = accountCurrency;
                                            transactionRow["Rate"] = rate;
                                            // Takes column 2 for euro accounts and column 3 for
                                            // franc accounts and parses it with French number
                                            // rules. It rounds the value to two decimals by
                                            // formatting and parsing it back, and flips the sign
                                            // for "CC" accounts.
                                            transactionRow["Amount"] = Conversions.ToDouble(double.Parse(fields[accountCurrency.Equals("EUR") ? 2 : 3], NumberStyles.Any, fr).ToString("N2")) * (double) (accountType.Equals("CC") ? -1 : 1);
                                            transactionRow["TRNTYPE"] = Conversions.ToDouble(transactionRow["Amount"]) > 0.0 ? "CREDIT" : "DEBIT";
                                            // Labels of current accounts are split on ':' and the
                                            // number of parts decides which of them become memo,
                                            // reference and payee.
                                            if (accountType.Equals("CR"))
                                            {
                                                label = fields[1].Trim();
                                                labelParts = label.Split(':');
                                                switch (labelParts.Count())
                                                {
                                                    // With two parts, e.g. "VIREMENT COMPTE DUPONT
                                                    // REFERENCE : 123", the reference is "123". The
                                                    // payee is the last word "DUPONT" and the memo is
                                                    // "VIREMENT COMPTE", the first part without
                                                    // "REFERENCE" and the payee.
                                                    case 2:
                                                        transactionRow["Reference"] = labelParts.Last().Trim();
                                                        if (labelParts.First().Contains("COMPTE"))
                                                        {
                                                            transactionRow["Payee"] = labelParts.First().Replace("REFERENCE", "").Trim().Trim().Split(' ').Last();
                                                            string firstPart = labelParts.First().Replace("REFERENCE", "").Trim();
                                                            transactionRow["Memo"] = firstPart.Replace(Information.IsDBNull(RuntimeHelpers.GetObjectValue(transactionRow["Payee"])) ? "'" : Conversions.ToString(transactionRow["Payee"]), "").Trim();
                                                        }
                                                        else
                                                        {
                                                            transactionRow["Memo"] = labelParts.First().Replace("REFERENCE", "").Replace("reference", "").Trim();
                                                            break;
                                                        }
                                                        break;
                                                    // Three parts map in order to memo, reference and
                                                    // payee.
                                                    case 3:
                                                        transactionRow["Reference"] = labelParts[1].Trim();
                                                        transactionRow["Memo"] = labelParts.First().Trim();
                                                        transactionRow["Payee"] = labelParts.Last().Trim();
                                                        break;
                                                    // Four parts give memo = parts 0 and 1 joined by a
                                                    // space, payee = part 2 and reference = part 3; a
                                                    // first part starting with "TRANSFERT" marks a
                                                    // transfer.
                                                    case 4:
                                                        transactionRow["Reference"] = labelParts.Last().Trim();
                                                        transactionRow["Memo"] = $"{labelParts[0].Trim()} {labelParts[1].Trim()}";
                                                        transactionRow["Payee"] = $"{labelParts[2].Trim()}";
                                                        if (labelParts[0].StartsWith("TRANSFERT"))
                                                        {
                                                            transactionRow["TRNTYPE"] = "XFER";
                                                            break;
                                                        }
                                                        break;
                                                    // One part or five or more keep the whole label as
                                                    // memo with no payee or reference; quarterly and
                                                    // transfer fee labels are typed as fees.
                                                    default:
                                                        transactionRow["Memo"] = label;
                                                        if (label.StartsWith("FRAIS TRIMESTRIELS") || label.StartsWith("FRAIS TRANSFERT"))
                                                        {
                                                            transactionRow["TRNTYPE"] = "FEE";
                                                            break;
                                                        }
                                                        break;
                                                }
                                            }
                                            else
                                            {
                                                transactionRow["Memo"] = fields[1].Trim();
                                                // For "CC" accounts the payee is the label text
                                                // before the first character of the raw amount
                                                // string, then cut at the first '/'.
                                                transactionRow["Payee"] = fields[1].Trim().Split(Conversions.ToChar(fields[accountCurrency.Equals("EUR") ? 2 : 3])).First().Trim().Split('/').First().Trim();
                                                // Only payees of negative amounts are collected,
                                                // each name once, for adding to the payee table
                                                // after parsing.
                                                if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(transactionRow["Payee"])) && Conversions.ToString(transactionRow["Payee"]).Length > 0 && !payeeNames.Contains(Conversions.ToString(transactionRow["Payee"])) && Conversions.ToDecimal(transactionRow["Amount"]) < 0M)
                                                    payeeNames.Add(Conversions.ToString(transactionRow["Payee"]));
                                            }
                                            if (rowsPerDate.ContainsKey(transactionDate))
                                                rowsPerDate[transactionDate] = checked (rowsPerDate[transactionDate] + 1);
                                            else
                                                rowsPerDate.Add(transactionDate, 1);
                                            // Builds "FITID" + yyyyMMdd + a three-digit day
                                            // counter, so the third row on one day ends in "003".
                                            // Over 999 rows on one day would give a longer id.
                                            transactionRow["FITID"] = "FITID" + Strings.Format(transactionDate, "yyyyMMdd") + rowsPerDate[transactionDate].ToString("D3");
                                            table.Rows.Add(transactionRow);
                                        }
                                        catch (Exception ex)
                                        {
                                            ProjectData.SetProjectError(ex);
                                            if (errors.ContainsKey(ex.Message))
                                                errors[ex.Message] = checked (errors[ex.Message] + 1);
                                            else
                                                errors.Add(ex.Message, 1);
                                            ProjectData.ClearProjectError();
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // These checks are not exclusive, so one line can match several of
                                // them.
                                if (fields[0].Contains("Numéro Compte"))
                                    accountNumber = fields[1].Trim();
                                if (fields[0].Contains("Compte tenu en"))
                                    accountCurrency = fields[1].Trim().Equals("euros") ? "EUR" : "FRF";
                                if (fields[0].Contains("Type"))
                                    accountType = fields[1].Trim().Equals("CCP") ? "CR" : "CC";
                                // The balance key is "EUR" when the label mentions EURO and "FRF"
                                // otherwise.
                                if (fields[0].StartsWith("Solde"))
                                    balances.Add(fields[0].Contains("EURO") ? "EUR" : "FRF", double.Parse(fields[1], fr));
                                // This end date is later replaced by the latest transaction date
                                // whenever rows were imported.
                                if (fields[0].StartsWith("Date"))
                                    DateTime.TryParseExact(fields[1].Trim(), new[]{ "d/M/yyyy", "dd/MM/yyyy", "dd/M/yyyy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out endDate);
                                if (fields[0].StartsWith("prélevé au"))
                                {
                                    if (fields.Count() > 2)
                                        balances.Add("EUR", double.Parse(fields[2], fr));
                                    if (fields.Count() > 3)
                                        balances.Add("FRF", double.Parse(fields[3], fr));
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }
        // No rows covers a cancelled dialog, a file without a header line and a file where every
        // row failed.
        if (table.Rows.Count == 0)
        {
            progress.Text = "ERROR: File does not contain any transactions.";
        }
        else
        {
            try
            {
                // Sorting only the default view leaves the table's row order as read.
                table.DefaultView.Sort = "Date, FITID ASC";
                DataRow row = accounts.NewRow();
                // The account number fills both the first and second columns; the balance comes
                // from the account's own currency, and a missing balance throws here and yields
                // null.
                row.ItemArray = new object[6]
                {
                    accountNumber,
                    accountNumber,
                    accountType.Equals("CR") ? "Current / Checking" : "Credit Card",
                    accountCurrency,
                    (decimal) balances[accountCurrency.Equals("EUR") ? "EUR" : "FRF"],
                    Conversions.ToDecimal(rate)
                };
                accounts.Rows.Add(row);
                progress.Text = "Ready ...";
                // Errors collected while reading rows are shown in one message box, one line per
                // message with its count.
                if (errors.Count > 0)
                {
                    StringBuilder errorMessages = new StringBuilder();
                    Array.ForEach(errors.Keys.ToArray(), key => errorMessages.Append(key + " (" + Conversions.ToString(errors[key]) + ")\r\n"));
                    MessageBox.Show(errorMessages.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    errorMessages.Length = 0;
                }
                if (payeeNames.Count > 0)
                {
                    foreach (string payeeName in payeeNames)
                    {
                        try
                        {
                            // Builds the list of existing payee names afresh for each candidate,
                            // so a name is added only if no row in payeeTable already has it under
                            // NAME.
                            if (!string.IsNullOrEmpty(payeeName) && !payeeTable.Rows.Cast<object>().Select(x => Conversions.ToString(((DataRow) x)["NAME"])).ToList().Contains(payeeName))
                            {
                                DataRow payeeRow = payeeTable.NewRow();
                                payeeRow["NAME"] = payeeName;
                                payeeTable.Rows.Add(payeeRow);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            if (errors.ContainsKey(ex.Message))
                                errors[ex.Message] = checked (errors[ex.Message] + 1);
                            else
                                errors.Add(ex.Message, 1);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                // The reported period spans the earliest and latest imported transaction dates,
                // overriding any date read from the header.
                transactionDate = table.Rows.Cast<object>().Select(x => (DataRow) x).Select(x => Conversions.ToDate(x["Date"])).Min();
                endDate = table.Rows.Cast<object>().Select(x => (DataRow) x).Select(x => Conversions.ToDate(x["Date"])).Max();
                // Only the balance in the account's currency is returned.
                if (accountCurrency.Equals("FRF"))
                    balances.Remove("EUR");
                else
                    balances.Remove("FRF");
                result = new Dictionary<string, object>()
                {
                    {
                        "startDate",
                        transactionDate
                    },
                    {
                        "endDate",
                        endDate
                    },
                    {
                        "acType",
                        accountType
                    },
                    {
                        "rates",
                        new Dictionary<string, double>()
                        {
                            {
                                "EURFRF",
                                Conversions.ToDouble(rate)
                            },
                            {
                                "FRFEUR",
                                1.0 / Conversions.ToDouble(rate)
                            }
                        }
                    },
                    {
                        "multiCurrency",
                        accountCurrency.Equals("FRF")
                    },
                    {
                        "accountNumber",
                        accountNumber
                    },
                    {
                        "balances",
                        balances
                    }
                };
                // Franc accounts are flagged multi-currency and carry "EUR" as the primary
                // currency.
                if (accountCurrency.Equals("FRF"))
                    result.Add("priCur", "EUR");
                return result;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }
        return null;
    }
}
