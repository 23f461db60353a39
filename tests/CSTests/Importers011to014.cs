using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OFX_and_QIF_Writer;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// The C# importers 011, 012, 013 and 014 loaded through the program's own plug-in path.
    /// </summary>
    public class Importers011to014
    {
        /// <summary>The header line is skipped; the type column gives the sign; the last balance is kept.</summary>
        [Fact]
        public void AibLoadsStatement()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AIBIE.dll", TheProgram.Data("011/aib.csv"));
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(2, rows.Count);
            var tesco = rows["FITID20230315001"];
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)tesco["Date"]);
            Assert.Equal(-12.50m, (decimal)tesco["Amount"]);
            Assert.Equal("DEBIT", tesco["TRNTYPE"]);
            Assert.Equal("TESCO STORES", tesco["Payee"]);
            Assert.Equal("EUR", tesco["Currency"]);
            var salary = rows["FITID20230316001"];
            Assert.Equal(1000m, (decimal)salary["Amount"]);
            Assert.Equal("CREDIT", salary["TRNTYPE"]);
            Assert.Equal("SALARY ACME", salary["Memo"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("12345-678", account["Name"]);
            Assert.Equal(2234.56m, (decimal)account["Balance"]);
        }

        /// <summary>Charges are positive in the file and become debits; the payee is the text before '*'.</summary>
        [Fact]
        public void AmazonCCLoadsStatement()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AmazonCC.dll", TheProgram.Data("012/amazoncc.csv"));
            var rows = TheProgram.Rows(form).Rows.Cast<DataRow>().OrderBy(r => (DateTime)r["Date"]).ToList();
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)rows[0]["Date"]);
            Assert.Equal(-25m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("AMAZON.CO.UK", rows[0]["Payee"]);
            Assert.Equal("AMAZON.CO.UK*AB12CD34E AMAZON.CO.UK", rows[0]["Memo"]);
            Assert.Equal(100m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            Assert.Equal(DBNull.Value, rows[1]["Payee"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("Credit Card", account["AcType"]);
            Assert.Equal(75m, (decimal)account["Balance"]);
        }

        /// <summary>
        /// Settlement lines are summed per transaction type and order; a one-row group between others
        /// and the last group are written too, each with its own memo and account, and a group
        /// opened by a "Principal" line is not excluded.
        /// </summary>
        [Fact]
        public void AmazonSettlementWritesEveryGroup()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AmazonCSV.dll", TheProgram.Data("013/settlement.txt"));
            var rows = TheProgram.Rows(form).Rows.Cast<DataRow>().ToDictionary(r => (string)r["Payee"]);
            Assert.Equal(3, rows.Count);
            var order = rows["111-AAA"];
            Assert.Equal(new DateTime(2023, 3, 5), ((DateTime)order["Date"]).Date);
            Assert.Equal(21.99m, (decimal)order["Amount"]);
            Assert.Equal("CREDIT", order["TRNTYPE"]);
            Assert.Equal("Order CHQ 111-AAA", order["Memo"]);
            Assert.Equal("1234567AFN", order["Account"]);
            Assert.False((bool)order["cb"]);
            var refund = rows["222-BBB"];
            Assert.Equal(new DateTime(2023, 3, 6), ((DateTime)refund["Date"]).Date);
            Assert.Equal(-5m, (decimal)refund["Amount"]);
            Assert.Equal("DEBIT", refund["TRNTYPE"]);
            Assert.Equal("Refund CHQ 222-BBB", refund["Memo"]);
            Assert.Equal("1234567MFN", refund["Account"]);
            Assert.False((bool)refund["cb"]);
            Assert.Equal(new DateTime(2023, 3, 7), ((DateTime)rows["333-CCC"]["Date"]).Date);
        }

        /// <summary>A group whose lines sum to zero is left out; the groups after it are still written.</summary>
        [Fact]
        public void AmazonSettlementSkipsOnlyTheZeroGroup()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AmazonCSV.dll", TheProgram.Data("013/settlement-zero.txt"));
            var rows = TheProgram.Rows(form).Rows.Cast<DataRow>().ToDictionary(r => (string)r["Payee"]);
            Assert.Equal(new[] { "222-BBB", "333-CCC" }, rows.Keys.OrderBy(k => k));
            Assert.Equal(new DateTime(2023, 3, 6), ((DateTime)rows["222-BBB"]["Date"]).Date);
            Assert.Equal(10m, (decimal)rows["222-BBB"]["Amount"]);
            Assert.Equal(new DateTime(2023, 3, 7), ((DateTime)rows["333-CCC"]["Date"]).Date);
            Assert.Equal(-3m, (decimal)rows["333-CCC"]["Amount"]);
        }

        /// <summary>A settlement line whose amount cannot be read is reported, also when the other lines load.</summary>
        [Fact]
        public void AmazonSettlementReportsUnreadableLineBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AmazonCSV.dll", TheProgram.Data("013/settlement-bad.txt"));
            Assert.Equal(2, TheProgram.Rows(form).Rows.Count);
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Errors loading file."));
        }

        /// <summary>The header layout: de-DE amounts, charges negated, the payee is the text before '*'.</summary>
        [Fact]
        public void AmexDELoadsStatement()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "AmexDE.dll", TheProgram.Data("014/amexde.csv"));
            var rows = TheProgram.ByFitid(form);
            Assert.Equal(2, rows.Count);
            var amazon = rows["FITID20230315001"];
            Assert.Equal(new DateTime(2023, 3, 15), (DateTime)amazon["Date"]);
            Assert.Equal(-12.50m, (decimal)amazon["Amount"]);
            Assert.Equal("DEBIT", amazon["TRNTYPE"]);
            Assert.Equal("AMAZON.DE", amazon["Payee"]);
            Assert.Equal("AMAZON.DE*AB12CD AMAZON.DE", amazon["Memo"]);
            var payment = rows["FITID20230316001"];
            Assert.Equal(100m, (decimal)payment["Amount"]);
            Assert.Equal("CREDIT", payment["TRNTYPE"]);
            var account = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal("Credit Card", account["AcType"]);
            Assert.Equal(87.50m, (decimal)account["Balance"]);
        }
    }
}
