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

/// <summary>
/// Toolbar plugin that imports a postal bank statement export, CSV or TSV, into the caller's
/// transaction, account and payee tables.
/// </summary>
public class BanquePostalle : IBasicInterface
{
    public bool ownDialog;

    public BanquePostalle()
    {
        ownDialog = true;
    }

    public ToolStripButton GetButton(Dictionary<string, object> args) => new ToolStripButton()
    {
        Text = "Banque Postalle (FR)",
        DisplayStyle = ToolStripItemDisplayStyle.Text,
        Tag = (object) Conversions.ToString(args["version"]),
        Size = new Size(140, 35),
        AutoSize = false,
        ForeColor = Color.Transparent,
        AutoToolTip = false
    };

    /// <summary>
    /// Reads "table", "accounts", "payeeTable", "progress" and "defAccount" from args. It clears
    /// the transaction and account tables before parsing. It returns null when no dialog file is
    /// chosen, when no transaction row was parsed, or when building the result fails.
    /// </summary>
    public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
    {
        Dictionary<string, object> dictionary;
        DataTable table = (DataTable) args["table"];
        string str1 = Conversions.ToString(args["filePath"]);
        string str2 = Conversions.ToString(args["currency"]);
        DataTable accounts = (DataTable) args["accounts"];
        string str3 = Conversions.ToString(args["defAccount"]);
        ToolStripStatusLabel progress = (ToolStripStatusLabel) args["progress"];
        Dictionary<System.DateTime, int> dictionary1 = new Dictionary<System.DateTime, int>();
        DataTable payeeTable = (DataTable) args["payeeTable"];
        string[] strArray = (string[]) null;
        DataRow dataRow = (DataRow) null;
        System.DateTime dateTime1 = System.DateTime.MinValue;
        List<string> stringList = new List<string>();
        Dictionary<string, int> errors = new Dictionary<string, int>();
        List<string> stringList1 = new List<string>();
        System.DateTime dateTime2 = System.DateTime.MinValue;
        Dictionary<string, double> dictionary2 = new Dictionary<string, double>();
        string str4 = "EUR";
        string str5 = (string) null;
        // Account type defaults to "CR" until a "Type" header line sets it. Only "CCP" keeps "CR";
        // any other value gives "CC", whose amounts are negated.
        string str6 = "CR";
        using (OpenFileDialog openFileDialog = new OpenFileDialog()
        {
            Title = "Select Banque Postalle (FR) CSV / TSV files",
            Filter = "CSV / TSV Files (*.csv, *.tsv)|*.csv;*.tsv;"
        })
        {
            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                CultureInfo fr = new CultureInfo("fr-FR");
                string str7 = (string) null;
                new Dictionary<int, List<DataRow>>();
                try
                {
                    table.Rows.Clear();
                    accounts.Rows.Clear();
                    str1 = openFileDialog.FileName;
                    // The delimiter follows the file extension: a name ending in "csv" is split on
                    // ';' and anything else on tab.
                    string[] strArray1 = !str1.ToLower().EndsWith("csv") ? new string[1]
                    {
                        "\t"
                    } : new string[1] { ";" };
                    string[] str8 = (string[]) null;
                    TextFieldParser textFieldParser = new TextFieldParser(str1, Encoding.GetEncoding(1252))
                    {
                        HasFieldsEnclosedInQuotes = true,
                        Delimiters = strArray1
                    };
                    using (TextFieldParser textFieldParser1 = textFieldParser)
                    {
                        while (!textFieldParser1.EndOfData)
                        {
                            strArray = textFieldParser1.ReadFields();
                            // A line is taken as the column header once more than two of the four
                            // expected titles match. Lines before it are treated as header
                            // key/value lines, and every line after it is read by the inner loop.
                            if (((IEnumerable<string>) strArray).Intersect<string>((IEnumerable<string>) new string[4]{ "Date", "Libellé", "Montant(EUROS)", "Montant(FRANCS)" }).Count<string>() > 2)
                            {
                                // The rate is fixed once, at the column header. For a franc
                                // account it is EUR balance / FRF balance, so "Solde" or "prélevé
                                // au" lines must come before the header, or the dictionary lookup
                                // throws. Example: 100 EUR and 655.957 FRF give "0.15245".
                                if (Information.IsNothing((object) str5))
                                    str5 = Conversions.ToString(str4.Equals("EUR") ? (object) 1 : (object) (dictionary2["EUR"] / dictionary2["FRF"]).ToString("N5"));
                                while (!textFieldParser1.EndOfData)
                                {
                                    strArray = textFieldParser1.ReadFields();
                                    // A "prélevé au" line after the header is used only if no
                                    // balance was read earlier, since Add would throw on a
                                    // duplicate key.
                                    if (dictionary2.Keys.Count == 0 && strArray[0].StartsWith("prélevé au"))
                                    {
                                        if (((IEnumerable<string>) strArray).Count<string>() > 2)
                                            dictionary2.Add("EUR", double.Parse(strArray[2], (IFormatProvider) fr));
                                        if (((IEnumerable<string>) strArray).Count<string>() > 3)
                                            dictionary2.Add("FRF", double.Parse(strArray[3], (IFormatProvider) fr));
                                    }
                                    else if (DateTime.TryParseExact(strArray[0].Trim(), new string[4]{ "d/M/yyyy", "dd/MM/yyyy", "dd/M/yyyy", "d/MM/yyyy" }, (IFormatProvider) CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime1))
                                    {
                                        try
                                        {
                                            dataRow = table.NewRow();
                                            dataRow["Account"] = (object) str3;
                                            dataRow["Date"] = (object) dateTime1;
                                            dataRow["Currency"] = (object) str4;
                                            dataRow["Rate"] = (object) str5;
                                            // The amount comes from the euro column (index 2) or
                                            // the franc column (index 3), depending on the account
                                            // currency. It is rounded to two places through an
                                            // "N2" string round trip and negated for "CC"
                                            // accounts.
                                            dataRow["Amount"] = (object) (Conversions.ToDouble(double.Parse(strArray[str4.Equals("EUR") ? 2 : 3], NumberStyles.Any, (IFormatProvider) fr).ToString("N2")) * (double) (str6.Equals("CC") ? -1 : 1));
                                            // Zero counts as DEBIT.
                                            dataRow["TRNTYPE"] = (object) (Conversions.ToDouble(dataRow["Amount"]) > 0.0 ? "CREDIT" : "DEBIT");
                                            if (str6.Equals("CR"))
                                            {
                                                str7 = strArray[1].Trim();
                                                // For "CR" accounts the label is split on ':', and
                                                // the number of pieces decides how Reference, Memo
                                                // and Payee are filled.
                                                str8 = str7.Split(':');
                                                switch (((IEnumerable<string>) str8).Count<string>())
                                                {
                                                    case 2:
                                                        dataRow["Reference"] = (object) ((IEnumerable<string>) str8).Last<string>().Trim();
                                                        if (((IEnumerable<string>) str8).First<string>().Contains("COMPTE"))
                                                        {
                                                            // With two pieces and "COMPTE" in the first, the
                                                            // last space-separated word becomes the payee and
                                                            // the rest of the text becomes the memo.
                                                            dataRow["Payee"] = (object) ((IEnumerable<string>) ((IEnumerable<string>) str8).First<string>().Replace("REFERENCE", "").Trim().Trim().Split(' ')).Last<string>();
                                                            string str9 = ((IEnumerable<string>) str8).First<string>().Replace("REFERENCE", "").Trim();
                                                            dataRow["Memo"] = (object) str9.Replace(Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow["Payee"])) ? "'" : Conversions.ToString(dataRow["Payee"]), "").Trim();
                                                            string str10 = Conversions.ToString(dataRow["Memo"]);
                                                        }
                                                        else
                                                        {
                                                            dataRow["Memo"] = (object) ((IEnumerable<string>) str8).First<string>().Replace("REFERENCE", "").Replace("reference", "").Trim();
                                                            break;
                                                        }
                                                        break;
                                                    case 3:
                                                        dataRow["Reference"] = (object) str8[1].Trim();
                                                        dataRow["Memo"] = (object) ((IEnumerable<string>) str8).First<string>().Trim();
                                                        dataRow["Payee"] = (object) ((IEnumerable<string>) str8).Last<string>().Trim();
                                                        break;
                                                    case 4:
                                                        dataRow["Reference"] = (object) ((IEnumerable<string>) str8).Last<string>().Trim();
                                                        dataRow["Memo"] = (object) $"{str8[0].Trim()} {str8[1].Trim()}";
                                                        dataRow["Payee"] = (object) $"{str8[2].Trim()}";
                                                        if (str8[0].StartsWith("TRANSFERT"))
                                                        {
                                                            dataRow["TRNTYPE"] = (object) "XFER";
                                                            break;
                                                        }
                                                        break;
                                                    default:
                                                        dataRow["Memo"] = (object) str7;
                                                        if (str7.StartsWith("FRAIS TRIMESTRIELS") || str7.StartsWith("FRAIS TRANSFERT"))
                                                        {
                                                            dataRow["TRNTYPE"] = (object) "FEE";
                                                            break;
                                                        }
                                                        break;
                                                }
                                            }
                                            else
                                            {
                                                dataRow["Memo"] = (object) strArray[1].Trim();
                                                // For "CC" accounts the payee is the label text
                                                // before the first character of the amount field,
                                                // then before the first '/'. Conversions.ToChar
                                                // takes only that first character. Only payees of
                                                // negative amounts are collected for the payee
                                                // table.
                                                dataRow["Payee"] = (object) ((IEnumerable<string>) ((IEnumerable<string>) strArray[1].Trim().Split(Conversions.ToChar(strArray[str4.Equals("EUR") ? 2 : 3]))).First<string>().Trim().Split('/')).First<string>().Trim();
                                                if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow["Payee"])) && Conversions.ToString(dataRow["Payee"]).Length > 0 && !stringList.Contains(Conversions.ToString(dataRow["Payee"])) && Conversions.ToDecimal(dataRow["Amount"]) < 0M)
                                                    stringList.Add(Conversions.ToString(dataRow["Payee"]));
                                            }
                                            // A per-date counter makes FITIDs unique within one
                                            // file. Example: the third row dated 5/3/2001 gets
                                            // "FITID20010305003". The ids depend on row order, so
                                            // importing again yields the same ids only if the file
                                            // is unchanged.
                                            if (dictionary1.ContainsKey(dateTime1))
                                                dictionary1[dateTime1] = checked (dictionary1[dateTime1] + 1);
                                            else
                                                dictionary1.Add(dateTime1, 1);
                                            dataRow["FITID"] = (object) ("FITID" + Strings.Format((object) dateTime1, "yyyyMMdd") + dictionary1[dateTime1].ToString("D3"));
                                            table.Rows.Add(dataRow);
                                        }
                                        catch (Exception ex)
                                        {
                                            ProjectData.SetProjectError(ex);
                                            Exception exception = ex;
                                            if (errors.ContainsKey(exception.Message))
                                                errors[exception.Message] = checked (errors[exception.Message] + 1);
                                            else
                                                errors.Add(exception.Message, 1);
                                            ProjectData.ClearProjectError();
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Header lines are matched by substring. A line whose first field
                                // contains "Type" also matches any other test it satisfies, so the
                                // checks are not exclusive.
                                if (strArray[0].Contains("Numéro Compte"))
                                    str3 = strArray[1].Trim();
                                if (strArray[0].Contains("Compte tenu en"))
                                    str4 = strArray[1].Trim().Equals("euros") ? "EUR" : "FRF";
                                if (strArray[0].Contains("Type"))
                                    str6 = strArray[1].Trim().Equals("CCP") ? "CR" : "CC";
                                // Balances are keyed "EUR" when the label contains "EURO" and
                                // "FRF" otherwise. A second balance for the same currency throws,
                                // and the outer catch then ends parsing.
                                if (strArray[0].StartsWith("Solde"))
                                    dictionary2.Add(strArray[0].Contains("EURO") ? "EUR" : "FRF", double.Parse(strArray[1], (IFormatProvider) fr));
                                // This header date is always replaced later by the latest
                                // transaction date.
                                if (strArray[0].StartsWith("Date"))
                                    DateTime.TryParseExact(strArray[1].Trim(), new string[3]{ "d/M/yyyy", "dd/MM/yyyy", "dd/M/yyyy" }, (IFormatProvider) CultureInfo.InvariantCulture, DateTimeStyles.None, out dateTime2);
                                if (strArray[0].StartsWith("prélevé au"))
                                {
                                    if (((IEnumerable<string>) strArray).Count<string>() > 2)
                                        dictionary2.Add("EUR", double.Parse(strArray[2], (IFormatProvider) fr));
                                    if (((IEnumerable<string>) strArray).Count<string>() > 3)
                                        dictionary2.Add("FRF", double.Parse(strArray[3], (IFormatProvider) fr));
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception exception = ex;
                    ProjectData.ClearProjectError();
                }
            }
        }
        if (table.Rows.Count == 0)
        {
            progress.Text = "ERROR: File does not contain any transactions.";
        }
        else
        {
            try
            {
                // Sorting affects only the default view, not the row order in the table.
                table.DefaultView.Sort = "Date, FITID ASC";
                DataRow row = accounts.NewRow();
                // The order is account id, name, type label, currency, balance and rate, which
                // must match the column order of the accounts table. The lookup throws if no
                // balance was read for the account currency.
                row.ItemArray = new object[6]
                {
                    (object) str3,
                    (object) str3,
                    str6.Equals("CR") ? (object) "Current / Checking" : (object) "Credit Card",
                    (object) str4,
                    (object) (decimal) dictionary2[str4.Equals("EUR") ? "EUR" : "FRF"],
                    (object) Conversions.ToDecimal(str5)
                };
                accounts.Rows.Add(row);
                progress.Text = "Ready ...";
                if (errors.Count > 0)
                {
                    StringBuilder errorMessages = new StringBuilder();
                    Array.ForEach<string>(errors.Keys.ToArray<string>(), new Action<string>(key => errorMessages.Append(key + " (" + Conversions.ToString(errors[key]) + ")\r\n")));
                    MessageBox.Show(errorMessages.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    errorMessages.Length = 0;
                }
                if (stringList.Count > 0)
                {
                    foreach (string str11 in stringList)
                    {
                        try
                        {
                            // Existing payee names are rebuilt for each candidate, so duplicates
                            // already in the table are not added again.
                            if (!string.IsNullOrEmpty(str11) && !payeeTable.Rows.Cast<object>().Select<object, string>((Func<object, string>) (x => Conversions.ToString(((DataRow) x)["NAME"]))).ToList<string>().Contains(str11))
                            {
                                DataRow row1 = payeeTable.NewRow();
                                row1["NAME"] = (object) str11;
                                payeeTable.Rows.Add(row1);
                            }
                        }
                        catch (Exception ex)
                        {
                            ProjectData.SetProjectError(ex);
                            Exception exception = ex;
                            if (errors.ContainsKey(exception.Message))
                                errors[exception.Message] = checked (errors[exception.Message] + 1);
                            else
                                errors.Add(exception.Message, 1);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                // The reported range is the min and max over all imported rows, and it replaces
                // both the loop variable and the header date.
                dateTime1 = table.Rows.Cast<object>().Select<object, DataRow>((Func<object, DataRow>) (x => (DataRow) x)).Select<DataRow, System.DateTime>((Func<DataRow, System.DateTime>) (x => Conversions.ToDate(x["Date"]))).Min<System.DateTime>();
                dateTime2 = table.Rows.Cast<object>().Select<object, DataRow>((Func<object, DataRow>) (x => (DataRow) x)).Select<DataRow, System.DateTime>((Func<DataRow, System.DateTime>) (x => Conversions.ToDate(x["Date"]))).Max<System.DateTime>();
                // Only the balance in the account's own currency is returned.
                if (str4.Equals("FRF"))
                    dictionary2.Remove("EUR");
                else
                    dictionary2.Remove("FRF");
                dictionary = new Dictionary<string, object>()
                {
                    {
                        "startDate",
                        (object) dateTime1
                    },
                    {
                        "endDate",
                        (object) dateTime2
                    },
                    {
                        "acType",
                        (object) str6
                    },
                    {
                        "rates",
                        (object) new Dictionary<string, double>()
                        {
                            {
                                "EURFRF",
                                Conversions.ToDouble(str5)
                            },
                            {
                                "FRFEUR",
                                1.0 / Conversions.ToDouble(str5)
                            }
                        }
                    },
                    {
                        "multiCurrency",
                        (object) str4.Equals("FRF")
                    },
                    {
                        "accountNumber",
                        (object) str3
                    },
                    {
                        "balances",
                        (object) dictionary2
                    }
                };
                // "priCur" is set only for franc accounts, together with "multiCurrency" being
                // true.
                if (str4.Equals("FRF"))
                    dictionary.Add("priCur", (object) "EUR");
                return dictionary;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                ProjectData.ClearProjectError();
            }
        }
        return (Dictionary<string, object>) null;
    }
}
