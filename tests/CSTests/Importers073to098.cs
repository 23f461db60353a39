/*
 * Drives importers 073 to 098 end to end, mostly through TheProgram.LoadRows. The tests index its
 * list by position, so row order is part of what each test checks. Tests assert row fields, the
 * account row from TheProgram.Account or every row of TheProgram.Accounts, and in a few places the
 * dialog texts or the period cells of DataGridView2. Several tests first load a different bank's
 * sample with TheProgram.Load and then require that the second load's rows and account are the
 * ones reported. Each test starts a fresh form and disposes it with using.
 */
using System;
using System.Collections.Generic;
using OFX_and_QIF_Writer;

namespace CSTests
{
    /// <summary>
    /// The C# importers 073 to 098 load their samples through their buttons in the program.
    /// </summary>
    public class Importers073to098
    {
        /// <summary>The "#" header lines give no rows; the account, currency and balance come from them; rows are dated by posting date.</summary>
        [Fact]
        public void MBankLoadsCzechStatement()
        {
            using var form = TheProgram.Start();
            // LoadRows returns the new rows as a list, so positions 0, 1 and 2 must follow the
            // FITID order checked below.
            var rows = TheProgram.LoadRows(form, "MBank.dll", "073/073.csv");
            // The two 6 March rows get counters 001 and 002; the # lines add none.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240306001", "FITID20240306002" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-250m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("Albert Praha", rows[0]["Payee"]);
            Assert.Equal("PLATBA KARTOU Nakup potravin", rows[0]["Memo"]);
            Assert.Equal("123", rows[0]["Reference"]);
            Assert.Equal(15000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("1234567890", account["Name"]);
            Assert.Equal("CZK", account["Currency"]);
            // The balance comes from the # lines, not from the rows.
            Assert.Equal(12345.67m, (decimal)account["Balance"]);
        }

        /// <summary>US dates; the "not-a-date" line gives no row; the balance is the sum of the card's rows; loaded after another bank, only its own rows show.</summary>
        [Fact]
        public void MbnaLoadsCardStatement()
        {
            using var form = TheProgram.Start();
            // MBank's sample is loaded first with plain Load. The later LoadRows must return only
            // the card's two rows, and Account must then report the card account.
            TheProgram.Load(form, "MBank.dll", TheProgram.Data("073/073.csv"));
            var rows = TheProgram.LoadRows(form, "MBNACSV.dll", "074/074.csv");
            Assert.Equal(2, rows.Count);
            // US month/day dates must map to 5 and 6 March.
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("TESCO STORES 1234", rows[0]["Payee"]);
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)rows[1]["Date"]);
            Assert.Equal(100m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("Credit Card", account["AcType"]);
            // 87.5 = 100 - 12.5, the card rows' sum; the earlier MBank rows add nothing to it.
            Assert.Equal(87.5m, (decimal)account["Balance"]);
        }

        /// <summary>The text path: the empty ",,,,," line gives no row; the last running balance closes.</summary>
        [Fact]
        public void SelteLioLoadsTextStatement()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "SelteLio.dll", "075/075.csv");
            // The empty ",,,,," line adds no row.
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("Coffee shop", rows[0]["Memo"]);
            Assert.Equal("REF001", rows[0]["Reference"]);
            Assert.Equal(100m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            Assert.Equal("Savings / Deposit", TheProgram.Account(form)["AcType"]);
            // 1334.56 is not the rows' sum (87.5), so it is the last running balance in the file.
            Assert.Equal(1334.56m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>New layout: Payee is the Payer/Payee Name, Memo the Payment Reference; the newest line's balance closes.</summary>
        [Fact]
        public void MetroLoadsNewLayout()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "MetroUK.dll", "076/076b.csv");
            // FITIDs are the file's own transaction IDs, not the generated FITID-date-counter
            // form.
            Assert.Equal(new[] { "TX0001", "TX0002" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-500m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("John Smith", rows[0]["Payee"]);
            Assert.Equal("Rent March", rows[0]["Memo"]);
            // The payment type lands in Reference.
            Assert.Equal("Faster Payment", rows[0]["Reference"]);
            Assert.Equal("TESCO", rows[1]["Payee"]);
            Assert.Equal("Groceries", rows[1]["Memo"]);
            // 1222.06 comes from the newest line's balance.
            Assert.Equal(1222.06m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>A line whose amount cannot be read is reported, though the others load.</summary>
        [Fact]
        public void MetroReportsUnreadableLineBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "MetroUK.dll", "076/076b-bad.csv");
            // TX0002 is the unreadable line and is absent; the lines on either side of it keep
            // their order.
            Assert.Equal(new[] { "TX0001", "TX0003" }, rows.Select(r => (string)r["FITID"]));
            // The count in the message, 1, matches the single line left out.
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Errors loading file.: Error processing 1 transactions."));
        }

        /// <summary>Each payment gives a credit and a fee row; a payment at 13:15 loads like one at 10:15; the header gives no row.</summary>
        [Fact]
        public void GoCardlessLoadsPaymentsAndFees()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "MWEF.dll", "077/077.csv");
            // Each payment ID appears twice, first for the payment and then with "_FEE" appended
            // for its fee.
            Assert.Equal(new[] { "PM0001", "PM0001_FEE", "PM0002", "PM0002_FEE" }, rows.Select(r => (string)r["FITID"]));
            // Date keeps the full time, 10:15:30.
            Assert.Equal(new DateTime(2024, 3, 5, 10, 15, 30), (DateTime)rows[0]["Date"]);
            Assert.Equal(10m, (decimal)rows[0]["Amount"]);
            Assert.Equal("CREDIT", rows[0]["TRNTYPE"]);
            Assert.Equal(-0.25m, (decimal)rows[1]["Amount"]);
            // Fee rows are negative and typed FEE.
            Assert.Equal("FEE", rows[1]["TRNTYPE"]);
            // The second payment keeps its afternoon time, 13:15:30, in Date.
            Assert.Equal(new DateTime(2024, 3, 5, 13, 15, 30), (DateTime)rows[2]["Date"]);
            Assert.Equal(20m, (decimal)rows[2]["Amount"]);
            var account = TheProgram.Account(form);
            Assert.Equal("ACC1", account["Name"]);
            Assert.Equal(29.5m, (decimal)account["Balance"]);
        }

        /// <summary>Payments to two payout accounts: each account's balance is the sum of its own rows.</summary>
        [Fact]
        public void GoCardlessGivesEachAccountItsOwnBalance()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "MWEF.dll", TheProgram.Data("077/077accounts.csv"));
            // ToDictionary throws on a duplicate name, so this also requires each account to
            // appear only once in the accounts table.
            var balances = TheProgram.Accounts(form).Rows.Cast<DataRow>().ToDictionary(a => (string)a["Name"], a => (decimal)a["Balance"]);
            Assert.Equal(9.75m, balances["ACC1"]);
            Assert.Equal(19.5m, balances["ACC2"]);
        }

        /// <summary>The program gets the statement's dates back; an empty payment reference gives a memo of type, account and partner.</summary>
        [Fact]
        public void N26LoadsAndSetsDates()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "N26.dll", "078/078.csv");
            Assert.Equal(3, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            // Date and valueDate are kept apart: 5 and 6 March.
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)rows[0]["valueDate"]);
            Assert.Equal(-23.45m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("REWE Markt", rows[0]["Payee"]);
            // With an empty payment reference, the memo joins type, account name and partner with
            // spaces: "Presentment", "Main Account", "REWE Markt".
            Assert.Equal("Presentment Main Account REWE Markt", rows[0]["Memo"]);
            Assert.Equal(500m, (decimal)rows[1]["Amount"]);
            // A non-empty reference becomes the memo as it is.
            Assert.Equal("Miete", rows[1]["Memo"]);
            Assert.Equal("FEE", rows[2]["TRNTYPE"]);
            // The period cells are read straight from form.DataGridView2: the start is 5 March and
            // the end 7 March.
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)form.DataGridView2.Rows[0].Cells[1].Value);
            Assert.Equal(new DateTime(2024, 3, 7), (DateTime)form.DataGridView2.Rows[1].Cells[1].Value);
            var account = TheProgram.Account(form);
            Assert.Equal("EUR", account["Currency"]);
            Assert.Equal(475.55m, (decimal)account["Balance"]);
        }

        /// <summary>"DR" rows are paid out, "CR" rows paid in; the balance is their sum.</summary>
        [Fact]
        public void NewcastleLoadsPaidInAndOut()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "NewcastleBS.dll", "082/082.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            // A DR row becomes a negative DEBIT.
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("CARD PAYMENT TESCO", rows[0]["Memo"]);
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            // 987.5 = 1000 - 12.5.
            Assert.Equal(987.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>The Credit Debit Indicator gives the sign; rows are dated by posting date; the Description names the payee, the card ending is the reference.</summary>
        [Fact]
        public void MinevelLoadsDebitsAndCredits()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "MINEVEL.dll", "083/083.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("COFFEE SHOP", rows[0]["Memo"]);
            // Memo and Payee both hold the Description text.
            Assert.Equal("COFFEE SHOP", rows[0]["Payee"]);
            Assert.Equal("1234", rows[0]["Reference"]);
            Assert.Equal(100m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            // The credit has no card ending, so Reference holds DBNull.Value.
            Assert.Equal(DBNull.Value, rows[1]["Reference"]);
            // 87.5 = 100 - 12.5.
            Assert.Equal(87.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>The first line holds account, period and balance; a repeated reference gets a suffix.</summary>
        [Fact]
        public void PncLoadsStatement()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "PNCBankUS.dll", "085/085.csv");
            // REF001 occurs twice: its later occurrence gets the suffix 002, giving REF001002,
            // while the first keeps the bare reference, so FITIDs stay unique.
            Assert.Equal(new[] { "REF001", "REF002", "REF001002" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("COFFEE SHOP", rows[0]["Payee"]);
            Assert.Equal("POS PURCHASE", rows[0]["Memo"]);
            Assert.Equal(100m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("1234567890", account["Name"]);
            // The balance comes from the first line, as do the account and the period.
            Assert.Equal(1234.56m, (decimal)account["Balance"]);
        }

        /// <summary>The "Konto:" and "Währung:" lines give account and currency, not rows.</summary>
        [Fact]
        public void PostFinanceLoadsStatement()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "postfinanceCH.dll", "086/086.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-45.2m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("Einkauf COOP Zuerich", rows[0]["Memo"]);
            // The currency from the "Währung:" line reaches each row.
            Assert.Equal("CHF", rows[0]["Currency"]);
            Assert.Equal(5000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("CH1234567890123456789", account["Name"]);
            // 1234.56 is not the rows' sum (4954.8), so it is read from the file.
            Assert.Equal(1234.56m, (decimal)account["Balance"]);
        }

        /// <summary>Both date forms load; the card number is padded; the balance is the sum.</summary>
        [Fact]
        public void QantasLoadsCardStatement()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "Qantas.dll", "087/087.csv");
            // Both rows fall on 5 March and get counters 001 and 002, although their dates are
            // written in different forms.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240305002" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(-45.2m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("WOOLWORTHS SYDNEY AU", rows[0]["Memo"]);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[1]["Date"]);
            Assert.Equal(500m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            // The last four card digits are padded with five asterisks.
            Assert.Equal("*****1234", account["Name"]);
            Assert.Equal("Credit Card", account["AcType"]);
            // 454.8 = 500 - 45.2.
            Assert.Equal(454.8m, (decimal)account["Balance"]);
        }

        /// <summary>New layout (its own dialog): the sign is the amount's; the newest line's balance closes.</summary>
        [Fact]
        public void RabobankLoadsNewLayout()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "RabobankNL.dll", "089/089.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("Jan Jansen", rows[0]["Payee"]);
            Assert.Equal("Boodschappen", rows[0]["Memo"]);
            Assert.Equal("REF001", rows[0]["Reference"]);
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            // The account name is the IBAN given in the file.
            Assert.Equal("NL11RABO0123456789", account["Name"]);
            // 1987.65 is not the rows' sum (987.5), so it is the newest line's balance.
            Assert.Equal(1987.65m, (decimal)account["Balance"]);
        }

        /// <summary>Old layout: a "D" row is money out; it has no balance column, so the balance is 0.</summary>
        [Fact]
        public void RabobankOldLayoutDebitIsNegative()
        {
            using var form = TheProgram.Start();
            // Single requires exactly one row.
            var row = TheProgram.LoadRows(form, "RabobankNL.dll", "089/089old.csv").Single();
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)row["Date"]);
            Assert.Equal(-12.5m, (decimal)row["Amount"]);
            Assert.Equal("DEBIT", row["TRNTYPE"]);
            Assert.Equal("JAN JANSEN", row["Payee"]);
            // Without a balance column the balance is 0, not the row's -12.5.
            Assert.Equal(0m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>Loaded after another bank: the account line gives the account and its row; both date forms load; DIRT is tax paid out.</summary>
        [Fact]
        public void RaboDirectLoadsOperations()
        {
            using var form = TheProgram.Start();
            // Starling's sample is loaded first; LoadRows must then return only the three
            // RaboDirect operations.
            TheProgram.Load(form, "StarlingBank.dll", TheProgram.Data("098/098.csv"));
            var rows = TheProgram.LoadRows(form, "RaboDirectie.dll", "090/090.csv");
            Assert.Equal(new[] { "OP0001", "OP0002", "OP0003" }, rows.Select(r => (string)r["FITID"]));
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-25m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("SHOP NAME", rows[0]["Payee"]);
            Assert.Equal("REF123", rows[0]["Reference"]);
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)rows[1]["Date"]);
            Assert.Equal(-5m, (decimal)rows[1]["Amount"]);
            // DIRT tax is typed INT and paid out as -5, while the interest credit is also INT but
            // positive.
            Assert.Equal("INT", rows[1]["TRNTYPE"]);
            Assert.Equal(10m, (decimal)rows[2]["Amount"]);
            Assert.Equal("INT", rows[2]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            // Account and currency come from the account line, not from the earlier Starling load.
            Assert.Equal("12345678", account["Name"]);
            Assert.Equal("EUR", account["Currency"]);
        }

        /// <summary>Dollar amounts; the row without a balance still loads; the first line's balance closes.</summary>
        [Fact]
        public void SallieMaeLoadsSavings()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "SallieMae.dll", "093/093.csv");
            // Three rows, including the one without a balance.
            Assert.Equal(3, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(12.34m, (decimal)rows[0]["Amount"]);
            Assert.Equal("CREDIT", rows[0]["TRNTYPE"]);
            Assert.Equal("Interest Payment", rows[0]["Memo"]);
            Assert.Equal("REF001", rows[0]["Reference"]);
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            // 1234.56 comes from the first line.
            Assert.Equal(1234.56m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>The account lines give the account; the transaction type gives TRNTYPE.</summary>
        [Fact]
        public void SantanderLoadsStatement()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "Santander.dll", "094/094.csv");
            Assert.Equal(3, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            // POS, XFER and DIRECTDEBIT follow the transaction type text; the sign alone would
            // give only DEBIT or CREDIT.
            Assert.Equal("POS", rows[0]["TRNTYPE"]);
            Assert.Equal("TESCO STORES", rows[0]["Payee"]);
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("XFER", rows[1]["TRNTYPE"]);
            Assert.Equal(-40m, (decimal)rows[2]["Amount"]);
            Assert.Equal("DIRECTDEBIT", rows[2]["TRNTYPE"]);
            Assert.Equal("ACME ENERGY", rows[2]["Payee"]);
            Assert.Equal("12345678", TheProgram.Account(form)["Name"]);
        }

        /// <summary>The account line gives account, currency and balance; the period line the dates.</summary>
        [Fact]
        public void StanChartLoadsDepositsAndWithdrawals()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "StanChartSG.dll", "097/097.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-50m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            Assert.Equal("FAST PAYMENT TO JOHN", rows[0]["Memo"]);
            // The account line's number is copied into each row.
            Assert.Equal("0123456789", rows[0]["Account"]);
            Assert.Equal(1.23m, (decimal)rows[1]["Amount"]);
            // Interest is typed INT.
            Assert.Equal("INT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("0123456789", account["Name"]);
            Assert.Equal("SGD", account["Currency"]);
            Assert.Equal(1234.56m, (decimal)account["Balance"]);
        }

        /// <summary>Counter Party is the payee, Reference the memo; the newest line's balance closes.</summary>
        [Fact]
        public void StarlingLoadsStatement()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "StarlingBank.dll", "098/098.csv");
            Assert.Equal(2, rows.Count);
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
            Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            Assert.Equal("DEBIT", rows[0]["TRNTYPE"]);
            // Counter Party becomes the payee, and the Reference text becomes the memo.
            Assert.Equal("Tesco", rows[0]["Payee"]);
            Assert.Equal("TESCO STORES 1234", rows[0]["Memo"]);
            Assert.Equal(1000m, (decimal)rows[1]["Amount"]);
            Assert.Equal("CREDIT", rows[1]["TRNTYPE"]);
            var account = TheProgram.Account(form);
            Assert.Equal("GBP", account["Currency"]);
            // 1987.5 is not the rows' sum (987.5), so it is the newest line's balance.
            Assert.Equal(1987.5m, (decimal)account["Balance"]);
        }

        /// <summary>A header repeated for a euro space switches the currency of the rows after it.</summary>
        [Fact]
        public void StarlingRepeatedHeaderSwitchesCurrency()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "StarlingBank.dll", "098/098eur.csv");
            // The row before the repeated header is GBP and the one after it EUR, in file order.
            Assert.Equal(new[] { "GBP", "EUR" }, rows.Select(r => (string)r["Currency"]));
        }

        /// <summary>A header line instead of the account line: rows and account keep the program's account; the rows give the period.</summary>
        [Fact]
        public void PncLoadsLayoutWithHeader()
        {
            using var form = TheProgram.Start();
            var row = TheProgram.LoadRows(form, "PNCBankUS.dll", "085/085b.csv").Single();
            // No dialog at all may be shown for this layout.
            Assert.Empty(TheProgram.Dialogs);
            Assert.Equal(-12.5m, (decimal)row["Amount"]);
            // Both the row and the account carry 1234567890.
            Assert.Equal("1234567890", row["Account"]);
            Assert.Equal("1234567890", TheProgram.Account(form)["Name"]);
            // With no period line, the start of the period is the row's date, 5 March.
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)form.DataGridView2.Rows[0].Cells[1].Value);
        }

        /// <summary>Each "Konto:" line starts an account of its own, with its own row and balance.</summary>
        [Fact]
        public void PostFinanceLoadsTwoAccounts()
        {
            using var form = TheProgram.Start();
            var rows = TheProgram.LoadRows(form, "postfinanceCH.dll", "086/086b.csv");
            // Each row carries the account of the "Konto:" line above it.
            Assert.Equal(new[] { "CH11", "CH22" }, rows.Select(r => (string)r["Account"]));
            var accounts = TheProgram.Accounts(form).Rows.Cast<DataRow>().ToList();
            // The accounts table holds one row per "Konto:" line, in file order.
            Assert.Equal(new[] { "CH11", "CH22" }, accounts.Select(a => (string)a["Name"]));
            // Each account has its own balance: 1234.56 for CH11 and 99 for CH22.
            Assert.Equal(new[] { 1234.56m, 99m }, accounts.Select(a => (decimal)a["Balance"]));
        }

        /// <summary>Each account keeps the currency of the "Währung:" line above its rows.</summary>
        [Fact]
        public void PostFinanceAccountsKeepTheirCurrency()
        {
            using var form = TheProgram.Start();
            TheProgram.LoadRows(form, "postfinanceCH.dll", "086/086c.csv");
            var accounts = TheProgram.Accounts(form).Rows.Cast<DataRow>().ToList();
            Assert.Equal(new[] { "CH11", "DE22" }, accounts.Select(a => (string)a["Name"]));
            // CH11 keeps CHF and DE22 keeps EUR, each from the "Währung:" line above its rows.
            Assert.Equal(new[] { "CHF", "EUR" }, accounts.Select(a => (string)a["Currency"]));
        }

        /// <summary>Without the account line: the type column gives TRNTYPE.</summary>
        [Fact]
        public void RaboDirectLoadsLayoutWithoutAccountLine()
        {
            using var form = TheProgram.Start();
            // Single requires exactly one row.
            var row = TheProgram.LoadRows(form, "RaboDirectie.dll", "090/090b.csv").Single();
            Assert.Equal("OP0001", row["FITID"]);
            Assert.Equal(-25m, (decimal)row["Amount"]);
            // The type column gives DEBIT.
            Assert.Equal("DEBIT", row["TRNTYPE"]);
            // The currency comes through as EUR without the account line.
            Assert.Equal("EUR", TheProgram.Account(form)["Currency"]);
        }
    }
}
