/*
 * Each test starts the program and loads one sample file through a named importer library with
 * TheProgram.LoadRows. It then checks the returned rows by column name (FITID, Date, Amount,
 * TRNTYPE, Payee, Memo, Reference, Currency) and checks the account that TheProgram.Account or
 * Accounts reports. Messages the program shows are read back from TheProgram.Dialogs, so a test
 * can require either that a bad line was reported or that nothing was. The tests run one at a time
 * under the assembly setting in Settings.cs.
 */
using System;
using System.Collections.Generic;
using OFX_and_QIF_Writer;

namespace CSTests
{
    /// <summary>
    /// The C# importers 102 to 113 load their samples through their buttons in the program.
    /// </summary>
    public class Importers102to113
    {
        /// <summary>The trailing "Closing balance" line has no date and gives no row.</summary>
        [Fact]
        public void TideLoadsPaidInAndPaidOut()
        {
            // The using var declaration disposes the form when the method ends, so every test
            // starts from a fresh form and releases it at the end.
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "Tide.dll", "102/102.csv");
            // Assert.Equal on two sequences also checks their order, so TX123 must come before
            // TX124; with only two IDs expected, the closing balance line adds no row.
            Assert.Equal(new[] { "TX123", "TX124" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5, 10, 15, 0), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("TESCO", rows[0]["Payee"]);
            Assert.Equal(500m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            // The balance agrees with the two amounts: -12.5 + 500 = 487.5.
            Assert.Equal(487.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>A line without an ID gets one from its date.</summary>
        [Fact]
        public void Trading212LoadsDepositAndInterest()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "Trading212CashISA.dll", "103/103.csv");
            // The second line has no ID, so its FITID is FITID followed by the digits of its date
            // and then 001.
            Assert.Equal(new[] { "abc-123", "FITID20240306001" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5, 10, 15, 0), (DateTime)rows[0]["Date"]);
            Assert.Equal(100m, (decimal)rows[0]["Amount"]);
            Assert.Equal("CREDIT", rows[0]["TRNTYPE"]);
            Assert.Equal(0.45m, (decimal)rows[1]["Amount"]);
            Assert.Equal("Interest", rows[1]["Memo"]);
            var account = TheProgram.Account(form);
            Assert.Equal("Savings / Deposit", account["AcType"]);
            Assert.Equal("GBP", account["Currency"]);
            // 100 + 0.45 = 100.45, the deposit plus the interest.
            Assert.Equal(100.45m, (decimal)account["Balance"]);
        }

        /// <summary>A one-field footer line is skipped and the transactions above it load.</summary>
        [Fact]
        public void Trading212SkipsOneFieldFooter()
        {
            using var form = TheProgram.Start();
            Assert.Equal(2, TheProgram.LoadRows(form, "Trading212CashISA.dll", "103/103footer.csv").Count);
            // An empty Dialogs list shows the footer was skipped without any error message being
            // shown.
            Assert.Empty(TheProgram.Dialogs);
        }

        /// <summary>One account per currency; its balance is the running balance of its newest line.</summary>
        [Fact]
        public void TransferWiseLoadsAnAccountPerCurrency()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "TransferWise.dll", "104/104.csv");
            Assert.Equal(new[] { "CARD-123", "TRANSFER-124", "TRANSFER-125" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("COFFEE SHOP", rows[0]["Payee"]);
            Assert.Equal("Invoice 42", rows[1]["Reference"]);
            Assert.Equal("EUR", rows[2]["Currency"]);
            // ToDictionary throws on a repeated key, so keying by Currency plus the count of 2
            // proves there is exactly one account each for GBP and EUR.
            var accounts = TheProgram.Accounts(form).Rows.Cast<DataRow>().ToDictionary(a => (string)a["Currency"]);
            Assert.Equal(2, accounts.Count);
            // The GBP account's name ends with its currency code.
            Assert.EndsWith("GBP", (string)accounts["GBP"]["Name"]);
            // The 987.5 is the newest GBP line's running balance, not a sum of the rows checked
            // above.
            Assert.Equal(987.5m, (decimal)accounts["GBP"]["Balance"]);
            Assert.Equal(50m, (decimal)accounts["EUR"]["Balance"]);
        }

        /// <summary>
        /// Two rows load: a debit to TESCO STORES and a credit of 1000, and the account is named by
        /// its number with balance 1000 - 12.5 = 987.5.
        /// </summary>
        [Fact]
        public void UlsterBankLoadsDebitAndCredit()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "UlsterBank.dll", "105/105.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("TESCO STORES", rows[0]["Payee"]);
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("12345678", account["Name"]);
            Assert.Equal(987.5m, (decimal)account["Balance"]);
        }

        /// <summary>The header line added to the sample has no date and gives no row; "--1000.00" is a credit.</summary>
        [Fact]
        public void UsaaClLoadsCardLines()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "USAACL.dll", "108/108.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-4.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("COFFEE SHOP", rows[0]["Payee"]);
            // The sample writes this amount as --1000.00, and it loads as a positive 1000 with
            // type CREDIT.
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            // 1000 - 4.5 = 995.5.
            Assert.Equal(995.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>Both date forms load; a debit's payee is its original description, a credit's its description.</summary>
        [Fact]
        public void UsaaUsLoadsNamedColumns()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "USAAUS.dll", "109/109a.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-4.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            // As a debit, this payee comes from the original description, while Reference holds
            // the file's Dining value.
            Assert.Equal("COFFEE SHOP #123 SAN ANTONIO TX", rows[0]["Payee"]);
            Assert.Equal("Dining", rows[0]["Reference"]);
            // This second line uses the other date form, and because it is a credit its payee is
            // the plain description.
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)rows[1]["Date"]);
            Assert.Equal("Paycheck", rows[1]["Payee"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            Assert.Equal(995.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>A file without a header is read by position from its first line; "--" marks money in.</summary>
        [Fact]
        public void UsaaUsLoadsHeaderlessFileFromItsFirstLine()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "USAAUS.dll", "109/109b.csv");
            // With no header, the columns are read by position and none holds an ID, so each of
            // the three lines gets FITID, its date digits and 001.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240306001", "FITID20240307001" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(-4.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("ACME STORE", rows[1]["Payee"]);
            // The third line is marked with -- and so loads as money in, positive 100.
            Assert.Equal(100m, (decimal)rows[2]["Amount"]);
            Assert.Equal(75.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>A malformed line in the named-column layout is reported and dropped; the lines after it load.</summary>
        [Fact]
        public void UsaaUsReportsMalformedLineAndLoadsTheRest()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "USAAUS.dll", "109/109c.csv");
            // The middle generated ID is absent because the malformed line between these two is
            // dropped, and the load continues past it.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240307001" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            // StartsWith matches only the message's opening, so any detail after "Error parsing
            // file." does not affect the test.
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Error parsing file."));
        }

        /// <summary>The zero line is dropped; the unreadable amount is reported and dropped.</summary>
        [Fact]
        public void UtilityWarehouseDropsZeroAndReportsBadAmount()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "UtilityWarehouse.dll", "110/110.csv");
            // Only two rows remain, because the zero-amount line and the line with the unreadable
            // amount are both dropped.
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("MKTPLACE", rows[0]["Payee"]);
            Assert.Equal(5m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            // This importer's message begins "Errors loading file.", which differs from USAAUS's
            // "Error parsing file."
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Errors loading file."));
            var account = TheProgram.Account(form);
            Assert.Equal("Credit Card", account["AcType"]);
            // -12.5 + 5 = -7.5, the sum of the two rows that remain.
            Assert.Equal(-7.5m, (decimal)account["Balance"]);
        }

        /// <summary>The Account ID line names the account; DR lines are negative; the program builds the account from the first line's balance, also after another bank.</summary>
        [Fact]
        public void YorkshireBankLoadsTypedLines()
        {
            using var form = TheProgram.Start();
            // Loading a USAAUS sample first checks that the Yorkshire account is still built from
            // its own file when another bank's data is already loaded.
            TheProgram.Load(form, "USAAUS.dll", TheProgram.Data("109/109a.csv"));
            var rows = TheProgram.LoadRows(form, "YorkshireBank.dll", "112/112.csv");
            // Here TRNTYPE follows each line's type, giving DIRECTDEBIT and DIRECTDEP as well as
            // DEBIT.
            Assert.Equal(new[] { "DEBIT", "DIRECTDEBIT", "DIRECTDEP" }, rows.Select(r => (string)r["TRNTYPE"]));
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("TESCO", rows[0]["Payee"]);
            Assert.Equal(-40m, (decimal)rows[1]["Amount"]);
            Assert.Equal("ACME ENERGY", rows[1]["Payee"]);
            Assert.Equal(1000m, (decimal)rows[2]["Amount"]);
            var account = TheProgram.Account(form);
            Assert.Equal("12345678", account["Name"]);
            Assert.Equal("Credit Card", account["AcType"]);
            // 987.5 is the first line's balance, not the sum of the rows, which would be -12.5 -
            // 40 + 1000 = 947.5.
            Assert.Equal(987.5m, (decimal)account["Balance"]);
        }

        /// <summary>A purchase is money in with its fee out; a refund is money out, and its zero fee adds no row.</summary>
        [Fact]
        public void ZellerLoadsPurchaseFeeAndRefund()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "Zeller.dll", "113/113.csv");
            // Two lines give three rows: the purchase gives CREDIT and FEE, and the refund's zero
            // fee adds none.
            Assert.Equal(new[] { "CREDIT", "FEE", "DEBIT" }, rows.Select(r => (string)r["TRNTYPE"]));
            Assert.Equal(new DateTime(2024, 3, 5, 9, 7, 31), (DateTime)rows[0]["Date"]);
            Assert.Equal(12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("REF001", rows[0]["Reference"]);
            Assert.Equal(-0.18m, (decimal)rows[1]["Amount"]);
            // The refund keeps its own time of day, 21:07:31, twelve hours after the purchase.
            Assert.Equal(new DateTime(2024, 3, 5, 21, 7, 31), (DateTime)rows[2]["Date"]);
            Assert.Equal(-5m, (decimal)rows[2]["Amount"]);
            var account = TheProgram.Account(form);
            Assert.Equal("Current / Checking", account["AcType"]);
            // 12.5 - 0.18 - 5 = 7.32, the sum of the three rows.
            Assert.Equal(7.32m, (decimal)account["Balance"]);
        }
    }
}
