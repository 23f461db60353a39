using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace UtilityWarehouse
{
    public class UtilityWarehouse : IBasicInterface
    {
        public UtilityWarehouse()
        {
        }

        public ToolStripButton GetButton(Dictionary<string, object> args)
        {
            ToolStripButton toolStripButton = new ToolStripButton();
            ToolStripButton item = toolStripButton;
            item.Text = "Utility Warehouse (UK)";
            item.DisplayStyle = ToolStripItemDisplayStyle.Text;
            item.Tag = Conversions.ToString(args["version"]);
            item.Size = new System.Drawing.Size(140, 35);
            item.AutoSize = false;
            item.ForeColor = System.Drawing.Color.Transparent;
            item.AutoToolTip = false;
            return item;
        }

        public Dictionary<string, object> LoadFile(Dictionary<string, object> args)
        {
            Dictionary<string, object> result;

            DataTable table = (DataTable)args["table"];
            string filePath = Conversions.ToString(args["filePath"]);
            string currency = Conversions.ToString(args["currency"]);
            DataTable accounts = (DataTable)args["accounts"];
            string defAccount = Conversions.ToString(args["defAccount"]);
            ToolStripStatusLabel progress = (ToolStripStatusLabel)args["progress"];
            Dictionary<DateTime, int> FITID = new Dictionary<DateTime, int>();
            DataTable payeeTable = (DataTable)args["payeeTable"];
            table.Rows.Clear();
            accounts.Rows.Clear();
            string[] array = null;
            DataRow dataRow = null;
            DateTime dt = DateTime.MinValue;
            Dictionary<string, int> ErrList = new Dictionary<string, int>();

            string acctNr = "1234567890";
            List<string> payeeList = new List<string>();
            List<string> flags = new List<string>();
            using (TextFieldParser textFieldParser = new TextFieldParser(filePath, System.Text.Encoding.GetEncoding("utf-8"), true))
            {
                textFieldParser.HasFieldsEnclosedInQuotes = true;
                textFieldParser.Delimiters = new string[1] { "," };
                while (!textFieldParser.EndOfData)
                {
                    try
                    {
                        if (textFieldParser.LineNumber == 1L)
                        {
                            array = new string[1] { textFieldParser.ReadLine() };
                        }

                        // The first line is read raw on the first pass and then ReadFields moves
                        // on, so the header never reaches the parser; a line that fails to split
                        // or lacks three fields throws into the outer catch and is skipped
                        // silently.
                        array = textFieldParser.ReadFields();
                        if (!DateTime.TryParse(array[0].Trim(), System.Globalization.CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.None, out dt))
                        {
                            continue;
                        }

                        try
                        {
                            // Column 2 is used unless it is blank, then column 3; a bad number
                            // throws here before the counter or row exists, so no FITID number is
                            // used and the message is counted in ErrList.
                            decimal.Parse(array[string.IsNullOrEmpty(array[2].Trim()) ? 3 : 2].Trim(), NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-GB").NumberFormat);
                            // If the FITID dictionary already contains the date, add 1 to the value, otherwise insert the date with a value of 1
                            if (FITID.ContainsKey(dt))
                            {
                                // The counter advances before the zero-amount check, so zero rows
                                // still consume a sequence number and the FITIDs of kept rows on
                                // that date can have gaps.
                                FITID[dt] = checked(FITID[dt] + 1);
                            }
                            else
                            {
                                FITID.Add(dt, 1);
                            }

                            dataRow = table.NewRow();
                            dataRow["Date"] = dt;
                            dataRow["Memo"] = Regex.Replace(array[1].Trim(), @"\s+", " ");
                            // Example: the third row dated 5 March 2024 gets "FITID20240305003";
                            // the D3 format keeps a fixed width only up to 999 rows per date.
                            dataRow["FITID"] = "FITID" + Strings.Format(dt, "yyyyMMdd") + FITID[dt].ToString("D3");
                            dataRow["Amount"] = decimal.Parse(array[string.IsNullOrEmpty(array[2].Trim()) ? 3 : 2].Trim(), NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-GB").NumberFormat);
                            // Zero counts as DEBIT here, but such rows are dropped below.
                            dataRow["TRNTYPE"] = decimal.Compare(Conversions.ToDecimal(dataRow["Amount"]), 0m) > 0 ? "CREDIT" : "DEBIT";
                            if (array[1].Contains("-"))
                            {
                                try
                                {
                                    // The payee is the text before the first hyphen, cut to what
                                    // follows the last asterisk if one is present; the text after
                                    // the last hyphen is kept as the place.
                                    string text = array[1].Split('-').First().Trim();
                                    if (text.Contains("*"))
                                        text = text.Split('*').Last().Trim();
                                    dataRow["Payee"] = text;
                                    // The check compares the bare name with entries stored as
                                    // "name|place", so it never matches and the same payee can be
                                    // listed many times; the later lookup against payeeTable
                                    // removes repeats.
                                    if (!payeeList.Contains(text))
                                    {
                                        payeeList.Add(text + "|" + array[1].Split('-').Last());
                                    }
                                }
                                catch (Exception ex10)
                                {
                                    ProjectData.SetProjectError(ex10);
                                    Exception ex = ex10;


                                    // Check if message already saves, if so add 1, if not insert at 1
                                    if (ErrList.ContainsKey(ex.Message))
                                    {
                                        ErrList[ex.Message] = checked(ErrList[ex.Message] + 1);
                                    }
                                    else
                                    {
                                        ErrList.Add(ex.Message, 1);
                                    }

                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                        catch (Exception ex14)
                        {
                            ProjectData.SetProjectError(ex14);
                            Exception ex2 = ex14;

                            // Check if message already saves, if so add 1, if not insert at 1
                            if (ErrList.ContainsKey(ex2.Message))
                            {
                                ErrList[ex2.Message] = checked(ErrList[ex2.Message] + 1);
                            }
                            else
                            {
                                ErrList.Add(ex2.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }

                        try
                        {
                            // Only add rows with a value
                            if (decimal.Compare(Conversions.ToDecimal(dataRow["Amount"]), 0m) != 0)
                            {
                                table.Rows.Add(dataRow);
                            }
                        }
                        catch (Exception ex15)
                        {
                            ProjectData.SetProjectError(ex15);
                            Exception ex3 = ex15;


                            // Check if message already saves, if so add 1, if not insert at 1
                            if (ErrList.ContainsKey(ex3.Message))
                            {
                                ErrList[ex3.Message] = checked(ErrList[ex3.Message] + 1);
                            }
                            else
                            {
                                ErrList.Add(ex3.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                    catch (Exception ex16)
                    {
                        ProjectData.SetProjectError(ex16);
                        Exception ex4 = ex16;
                        Debug.WriteLine(ex4.Message);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            // If there are no rows, not a valid imp file
            if (table.Rows.Count == 0)
            {
                // Returning null signals the host that nothing was loaded; the accounts table was
                // already cleared above.
                progress.Text = "ERROR: File does not contain any transactions.";
                return null;
            }
            else
            {

                // Show message box if there are any flags that are not known
                try
                {
                    if (flags.Count > 0)
                    {
                        MessageBox.Show("The following flags on transactions are not known.\r\nPlease send file sample to: support@galrinor.com" + "\r\n" + string.Join("\r\n", flags.Distinct().ToArray()), "Unknown transaction flags", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                catch (Exception ex42)
                {
                    ProjectData.SetProjectError(ex42);
                    Exception ex5 = ex42;
                    Debug.WriteLine(ex5.Message);
                    ProjectData.ClearProjectError();
                }

                // Add account details
                try
                {
                    // The account total is the sum of all kept amounts, so credits offset debits;
                    // it is stored as a string in the current culture.
                    decimal num2 = table.Rows.Cast<object>().Select((object x) => Conversions.ToDecimal(((DataRow)x)["Amount"])).Sum();
                    DataRow dataRow2 = accounts.NewRow();
                    // The six values must match the column order of the host's accounts table.
                    dataRow2.ItemArray = new object[6] { acctNr, acctNr, "Credit Card", currency, Conversions.ToString(num2), 1 };
                    accounts.Rows.Add(dataRow2);
                }
                catch (Exception ex43)
                {
                    ProjectData.SetProjectError(ex43);
                    Exception ex6 = ex43;

                    // Check if message already saves, if so add 1, if not insert at 1
                    if (ErrList.ContainsKey(ex6.Message))
                    {
                        ErrList[ex6.Message] = checked(ErrList[ex6.Message] + 1);
                    }
                    else
                    {
                        ErrList.Add(ex6.Message, 1);
                    }

                    ProjectData.ClearProjectError();
                }

                if (payeeList.Count > 0)
                {
                    // Matches the first 0 to 32 characters, which cuts long names to at most 32.
                    Regex regex1 = new Regex(@".{0,32}");
                    foreach (string item in payeeList)
                    {
                        try
                        {
                            if (string.IsNullOrEmpty(item))
                            {
                                continue;
                            }

                            // Add payee if not known yet, name cut to at most 32 characters
                            if (!payeeTable.Rows.Cast<object>().Select((object x) => Conversions.ToString(((DataRow)x)["NAME"])).ToList()
                                .Contains(item.Split('|').First()))
                            {
                                DataRow dataRow3 = payeeTable.NewRow();
                                dataRow3["NAME"] = regex1.Match(Regex.Replace(item.Split('|').First().Trim(), @"\s+", " ")).Value.Trim();
                                // CITY is the last space-separated word of the place text.
                                dataRow3["CITY"] = item.Split('|').Last().Trim().Split(' ').Last().Trim();
                                // ADDR1 is the place with every occurrence of the city word
                                // removed, not only the last one.
                                dataRow3["ADDR1"] = item.Split('|').Last().Replace(Information.IsDBNull(RuntimeHelpers.GetObjectValue(dataRow3["CITY"])) ? string.Empty : Conversions.ToString(dataRow3["CITY"]), string.Empty).Trim();
                                payeeTable.Rows.Add(dataRow3);
                            }
                        }
                        catch (Exception ex44)
                        {
                            ProjectData.SetProjectError(ex44);
                            Exception ex7 = ex44;



                            // Check if message already saves, if so add 1, if not insert at 1
                            if (ErrList.ContainsKey(ex7.Message))
                            {
                                ErrList[ex7.Message] = checked(ErrList[ex7.Message] + 1);
                            }
                            else
                            {
                                ErrList.Add(ex7.Message, 1);
                            }

                            ProjectData.ClearProjectError();
                        }
                    }
                }

                // Sorting by date then FITID keeps same-day rows in file order, because FITID
                // numbers rise in reading order.
                table.DefaultView.Sort = "Date, FITID ASC";
                progress.Text = "Ready ...";
                if (ErrList.Count > 0)
                {

                    // show message box listing each error, with count next to error message
                    StringBuilder replacementSb = new StringBuilder();
                    // Each distinct message is shown once with how many times it occurred.
                    Array.ForEach<string>(ErrList.Keys.ToArray<string>(), delegate (string x) { replacementSb.Append(x + " (" + Conversions.ToString(ErrList[x]) + ")\r\n"); });
                    MessageBox.Show(replacementSb.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    replacementSb.Length = 0;
                }
                // Column 1 is expected to be Date in the host's table layout; the list is not
                // empty because a table without rows has already returned.
                List<DateTime> list = table.Rows.Cast<object>().Select((object x) => Conversions.ToDate(((DataRow)x)[1])).OrderBy((DateTime q) => q).ToList();
                result = new Dictionary<string, object>
                {
                    {
                        "startDate",
                        list.First()
                    },

                    {
                        "endDate",
                        list.Last()
                    },

                    {
                        "acType",
                        "CR"
                    },

                    {
                        "multiCurrency",
                        false
                    },

                    {
                        "accountNumber",
                        null
                    },

                    {
                        "priCur",
                        "GBP"
                    }
                };
            }
            return result;
        }
    }
    public interface IBasicInterface
    {
        Dictionary<string, object> LoadFile(Dictionary<string, object> args);
        ToolStripButton GetButton(Dictionary<string, object> args);
    }
}
