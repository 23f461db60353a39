using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using OFX_and_QIF_Writer;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// The C# importers 017, 019, 022, 023, 024, 027, 028 and 029 loaded through the program's own
    /// plug-in path.
    /// </summary>
    public class Importers017to029
    {
        /// <summary>The detailed layout: codes give the types, a line without a date (the total) is skipped.</summary>
        [Fact]
        public void AugustBankLoadsDetailedLayout()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AugustBank.dll", TheProgram.Data("017/august.csv"));
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(2, rows.Count);
            var bill = rows["FITID20230315001"];
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)bill["Date"]);
            Assert.Equal(-12.50m, (decimal)bill["Amount"]);
            Assert.Equal("PAYMENT", bill["TRNTYPE"]);
            Assert.Equal("ACME UTILITIES CO", bill["Payee"]);
            Assert.Equal("REF001", bill["Reference"]);
            Assert.Equal("123456789", bill["Account"]);
            var pay = rows["FITID20230316001"];
            Assert.Equal(1000m, (decimal)pay["Amount"]);
            Assert.Equal("DEP", pay["TRNTYPE"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("123456789", account["Name"]);
            Assert.Equal(987.50m, (decimal)account["Balance"]);
        }

        /// <summary>A row whose amount cannot be read is reported, though the others load.</summary>
        [Fact]
        public void AugustBankReportsUnreadableRowBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AugustBank.dll", TheProgram.Data("017/august-bad.csv"));
            Assert.Equal(new[] { "FITID20230315001", "FITID20230317001" }, TheProgram.ByFitid(form).Keys.OrderBy(k => k));
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Errors loading file.: Error processing 1 transactions."));
        }

        /// <summary>Its own dialog; the "Conta" line names the account, the last Saldo is the balance.</summary>
        [Fact]
        public void BancoInterLoadsStatement()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "BancoInterSA.dll", TheProgram.Data("019/inter.csv"));
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(2, rows.Count);
            var pix = rows["FITID20230315001"];
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)pix["Date"]);
            Assert.Equal(-12.50m, (decimal)pix["Amount"]);
            Assert.Equal("DEBIT", pix["TRNTYPE"]);
            Assert.Equal("PAGAMENTO PIX", pix["Memo"]);
            Assert.Equal("JOAO", pix["Payee"]);
            var salary = rows["FITID20230316001"];
            Assert.Equal(1000m, (decimal)salary["Amount"]);
            Assert.Equal("CREDIT", salary["TRNTYPE"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("12345678", account["Name"]);
            Assert.Equal(2234.56m, (decimal)account["Balance"]);
        }

        /// <summary>
        /// US dates through the program's date-format box; the opening-balance row is not a
        /// transaction, the ending balance is the closing balance, and the statement runs from the
        /// beginning to the ending balance date.
        /// </summary>
        [Fact]
        public void BankOfAmericaLoadsStatementInDateOrder()
        {
            using var form = TheProgram.Start();
            ((ToolStrip)form.Controls.Find("ToolStrip1", true).Single()).Items["ToolStripComboBox1"].Text = "MM/dd/yyyy";
            TheProgram.Load(form, "BankOfAmerica.dll", TheProgram.Data("022/boa.csv"));
            var rows = TheProgram.Rows(form).Rows.Cast<DataRow>().OrderBy(r => (DateTime)r["Date"]).ToList();
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2023, 1, 15), (DateTime)rows[0]["Date"]);
            Assert.Equal(500m, (decimal)rows[0]["Amount"]);
            Assert.Equal("CREDIT", rows[0]["TRNTYPE"]);
            Assert.Equal("ACME PAYROLL", rows[0]["Memo"]);
            Assert.Equal(-200m, (decimal)rows[1]["Amount"]);
            Assert.Equal("DEBIT", rows[1]["TRNTYPE"]);
            Assert.Equal(1300m, (decimal)TheProgram.Accounts(form).Rows.Cast<DataRow>().Single()["Balance"]);
            Assert.Equal(new DateTime(2023, 1, 1), Convert.ToDateTime(form.DataGridView2.Rows[0].Cells[1].Value));
            Assert.Equal(new DateTime(2023, 1, 31), Convert.ToDateTime(form.DataGridView2.Rows[1].Cells[1].Value));
        }

        /// <summary>Debit and credit columns; a "POS" card entry gets its payee; the first balance in the file is kept (the export lists the newest first).</summary>
        [Fact]
        public void BankOfIrelandLoadsStatement()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "BankOfIreland.dll", TheProgram.Data("023/boi.csv"));
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(2, rows.Count);
            var card = rows["FITID20230315001"];
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)card["Date"]);
            Assert.Equal(-12.50m, (decimal)card["Amount"]);
            Assert.Equal("DEBIT", card["TRNTYPE"]);
            Assert.Equal("TESCO STORES", card["Payee"]);
            var salary = rows["FITID20230316001"];
            Assert.Equal(1000m, (decimal)salary["Amount"]);
            Assert.Equal("CREDIT", salary["TRNTYPE"]);
            Assert.Equal("SALARY ACME", salary["Memo"]);
            Assert.Equal(1234.56m, (decimal)TheProgram.Accounts(form).Rows.Cast<DataRow>().Single()["Balance"]);
        }

        /// <summary>Its own dialog; the key/value lines before the column header give currency, type and balance; a label of three parts gives memo, reference and payee.</summary>
        [Fact]
        public void BanquePostalleLoadsStatement()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "BanquePostalle.dll", TheProgram.Data("024/lbp.csv"));
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(2, rows.Count);
            var card = rows["FITID20230315001"];
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)card["Date"]);
            Assert.Equal(-12.50m, (decimal)card["Amount"]);
            Assert.Equal("DEBIT", card["TRNTYPE"]);
            Assert.Equal("EUR", card["Currency"]);
            var transfer = rows["FITID20230316001"];
            Assert.Equal(1000m, (decimal)transfer["Amount"]);
            Assert.Equal("CREDIT", transfer["TRNTYPE"]);
            Assert.Equal("VIREMENT DE ACME", transfer["Memo"]);
            Assert.Equal("REF123", transfer["Reference"]);
            Assert.Equal("SALAIRE", transfer["Payee"]);
            Assert.Equal("0123456A012", transfer["Account"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("0123456A012", account["Name"]);
            Assert.Equal("EUR", account["Currency"]);
            Assert.Equal("Current / Checking", account["AcType"]);
            Assert.Equal(1234.56m, (decimal)account["Balance"]);
        }

        /// <summary>Charges are negated; the reference is the FITID; a line without a date (the total) is skipped.</summary>
        [Fact]
        public void BarclaysBusinessCCLoadsCharge()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "BarclaysBusinessCC.dll", TheProgram.Data("027/bbcc.csv"));
            var row = TheProgram.Rows(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("REF123", row["FITID"]);
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)row["Date"]);
            Assert.Equal(-12.50m, (decimal)row["Amount"]);
            Assert.Equal("DEBIT", row["TRNTYPE"]);
            Assert.Equal("TESCO STORES", row["Payee"]);
            Assert.Equal("GROCERIES LONDON", row["Memo"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("1234", account["Name"]);
            Assert.Equal("Credit Card", account["AcType"]);
            Assert.Equal(-12.50m, (decimal)account["Balance"]);
        }

        /// <summary>A statement listed newest first still gives the period from its earliest to its latest date.</summary>
        [Fact]
        public void BarclaysBusinessCCNewestFirstGivesEarliestToLatestPeriod()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "BarclaysBusinessCC.dll", TheProgram.Data("027/bbccnewest.csv"));
            Assert.Equal(2, TheProgram.Rows(form).Rows.Count);
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)form.DataGridView2.Rows[0].Cells[1].Value);
            Assert.Equal(new DateTime(2023, 3, 16), (DateTime)form.DataGridView2.Rows[1].Cells[1].Value);
        }

        /// <summary>Without the ACE/Jet OLE DB provider the Excel-only importer reports its driver message and loads nothing.</summary>
        [Fact]
        public void BarclaysNetReportsTheMissingExcelDriver()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "BarclaysNet.dll", TheProgram.Data("027/bbcc.csv"));
            Assert.Contains(TheProgram.Dialogs, d => d.Contains("Cannot load Excel file"));
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count);
        }

        /// <summary>
        /// The program leaves BBandT.dll off its toolbar, so the load goes through FinalLoad with the
        /// plug-in's own button. Parentheses and a minus sign both mark a debit.
        /// </summary>
        [Fact]
        public void BBandTLoadsStatementThroughItsOwnButton()
        {
            using var form = TheProgram.Start();
            var dll = Path.Combine(Path.GetDirectoryName(typeof(Form1).Assembly.Location), "plugins", "BBandT.dll");
            Assert.Null(Form1.LoadPlugins(dll));
            var assembly = Assembly.LoadFile(dll);
            var type = assembly.GetTypes().First(t => t.IsClass && t.GetInterface("IBasicInterface") != null);
            var button = (ToolStripButton)type.GetMethod("GetButton").Invoke(Activator.CreateInstance(type), new object[] { new Dictionary<string, object> { { "version", assembly.FullName } } });
            typeof(Form1).GetMethod("FinalLoad", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, new object[] { button, type, TheProgram.Data("029/bbt.csv") });
            Application.DoEvents();
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(3, rows.Count);
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)rows["FITID20230315001"]["Date"]);
            Assert.Equal(-12.50m, (decimal)rows["FITID20230315001"]["Amount"]);
            Assert.Equal(1000m, (decimal)rows["FITID20230316001"]["Amount"]);
            Assert.Equal("CREDIT", rows["FITID20230316001"]["TRNTYPE"]);
            Assert.Equal(-5m, (decimal)rows["FITID20230317001"]["Amount"]);
            Assert.Equal("DEBIT", rows["FITID20230317001"]["TRNTYPE"]);
            Assert.Equal(2229.56m, (decimal)TheProgram.Accounts(form).Rows.Cast<DataRow>().Single()["Balance"]);
        }
    }
}
