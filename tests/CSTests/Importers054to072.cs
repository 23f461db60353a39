/*
 * Drives importers 054 to 072 end to end. Each test starts the program's form, has it load one
 * sample file through one importer DLL, and then checks the transaction rows, the account row and,
 * in places, the statement period or the recorded dialog texts. The Load helper pairs the load
 * with a lookup by FITID, so tests pick rows by key rather than by position and do not depend on
 * row order. Period reads the start and end dates straight from the summary grid control. Each
 * test creates its own form with TheProgram.Start and disposes it at the end through using.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using OFX_and_QIF_Writer;

namespace CSTests
{
    /// <summary>
    /// The C# importers 054 to 072 load their samples through their buttons in the program.
    /// </summary>
    public class Importers054to072
    {
        /// <summary>
        /// Runs the named importer DLL on the file name passed through TheProgram.Data, then
        /// returns the loaded rows in a dictionary that the tests index by FITID string.
        /// </summary>
        static Dictionary<string, DataRow> Load(Form1 form, string dll, string file)
        {
            TheProgram.Load(form, dll, TheProgram.Data(file));
            // The lookup is built only after Load returns, so it holds every row the import added.
            // An absent FITID then fails the test with a KeyNotFoundException at the indexer
            // rather than at an assertion.
            return TheProgram.ByFitid(form);
        }

        /// <summary>The statement period the program shows (start and end rows of its summary grid).</summary>
        static (DateTime Start, DateTime End) Period(Form1 form)
        {
            // With searchAllChildren set to true, Controls.Find also searches nested containers.
            // Single throws unless exactly one control has this name, and the cast throws if that
            // control is not a DataGridView.
            var grid = (DataGridView)form.Controls.Find("DataGridView2", true).Single();
            // Row 0 holds the start and row 1 the end, both in column 1. The DateTime casts throw
            // if either cell is null or DBNull, so calling this helper also requires both dates to
            // have been set.
            return ((DateTime)grid.Rows[0].Cells[1].Value, (DateTime)grid.Rows[1].Cells[1].Value);
        }

        /// <summary>The sectioned layout; the trailing "Total" line is no date and leaves the period alone.</summary>
        [Fact]
        public void DBSLoadsSectionedStatement()
        {
            // Each test gets its own form, and using disposes it when the test ends, whether it
            // passes or fails.
            using var form = TheProgram.Start();
            var rows = Load(form, "DBSSG.dll", "054/054.csv");
            // Exactly two rows: the section headers and the trailing Total line must give none.
            Assert.Equal(2, rows.Count);
            var pos = rows["FITID20240305001"];
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)pos["Date"]);
            Assert.Equal(-12.5m, (decimal)pos["Amount"]);
            Assert.Equal("POS", pos["TRNTYPE"]);
            Assert.Equal("SHOP NAME", pos["Payee"]);
            var salary = rows["FITID20240306001"];
            Assert.Equal(3000m, (decimal)salary["Amount"]);
            Assert.Equal("DIRECTDEP", salary["TRNTYPE"]);
            Assert.Equal("ACME PTE LTD", salary["Payee"]);
            Assert.Equal("MAR", salary["Reference"]);
            // The account number comes from the statement, not from a row; Account is called
            // afresh for each field that is checked.
            Assert.Equal("123-45678-9", TheProgram.Account(form)["Name"]);
            Assert.Equal("SGD", TheProgram.Account(form)["Currency"]);
            // 1000 is not the rows' sum (3000 - 12.5 = 2987.5), so this balance can only come from
            // the statement's own ledger balance line.
            Assert.Equal(1000m, (decimal)TheProgram.Account(form)["Balance"]);
            // 5 and 6 March are the two rows' own dates; reading the Total line as a date would
            // move the end of the period.
            Assert.Equal((new DateTime(2024, 3, 5), new DateTime(2024, 3, 6)), Period(form));
        }

        /// <summary>A row that cannot be read, or a second ledger balance, in the sectioned layout is reported and the section loads on.</summary>
        [Theory]
        [InlineData("054/054badrow.csv")]
        [InlineData("054/054twobal.csv")]
        public void DBSSectionGoesOnAfterUnreadableLine(string file)
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "DBSSG.dll", file);
            // Dictionary order is not specified, so the keys are sorted before the
            // element-by-element comparison. Both good rows must still load despite the bad row or
            // the second balance line.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240306001" }, rows.Keys.OrderBy(k => k));
            Assert.Equal(-12.5m, (decimal)rows["FITID20240305001"]["Amount"]);
            Assert.Equal(3000m, (decimal)rows["FITID20240306001"]["Amount"]);
            // The row's Account field carries the statement account, just as the account row does.
            Assert.Equal("123-45678-9", rows["FITID20240306001"]["Account"]);
            Assert.Equal("123-45678-9", TheProgram.Account(form)["Name"]);
            // In both variants the balance stays 1000, the same as in the clean file.
            Assert.Equal(1000m, (decimal)TheProgram.Account(form)["Balance"]);
            // Only the start of the message is matched, so the detail after it may vary.
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Errors loading file."));
        }

        /// <summary>Two bookings on one day get the day's first and second FITID.</summary>
        [Fact]
        public void DirektLoadsTwoBookingsOnOneDay()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "direktde.dll", "055/055.csv");
            Assert.Equal(2, rows.Count);
            var debit = rows["FITID20240305001"];
            // Date keeps the time of day, 09:00 here and 14:30 for the second booking, while the
            // FITIDs count within the day as 001 and 002.
            Assert.Equal(new DateTime(2024, 3, 5, 9, 0, 0), (DateTime)debit["Date"]);
            Assert.Equal(-45m, (decimal)debit["Amount"]);
            Assert.Equal("DEBIT", debit["TRNTYPE"]);
            Assert.Equal("Stadtwerke", debit["Payee"]);
            Assert.Equal("Strom", debit["Memo"]);
            var credit = rows["FITID20240305002"];
            Assert.Equal(new DateTime(2024, 3, 5, 14, 30, 0), (DateTime)credit["Date"]);
            Assert.Equal(100m, (decimal)credit["Amount"]);
            Assert.Equal("CREDIT", credit["TRNTYPE"]);
            Assert.Equal("1234567890", TheProgram.Account(form)["Name"]);
            // 55 is the two bookings' sum, 100 - 45.
            Assert.Equal(55m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>A one-field note line after the bookings is passed over and the bookings load.</summary>
        [Fact]
        public void DirektPassesOverOneFieldNoteLine()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "direktde.dll", "055/055footer.csv");
            // The note line adds no third row; the sorted keys must match exactly.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240305002" }, rows.Keys.OrderBy(k => k));
            Assert.Equal(55m, (decimal)TheProgram.Account(form)["Balance"]);
            // Passing over the note must not raise an importer error, so no recorded dialog may
            // mention a script error. Other dialogs are allowed.
            Assert.DoesNotContain(TheProgram.Dialogs, d => d.Contains("Script Error"));
        }

        /// <summary>Charges are negated and named; a payment is a credit with no payee.</summary>
        [Fact]
        public void DiscoverLoadsChargeAndPayment()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "Discover.dll", "056/056.csv");
            Assert.Equal(2, rows.Count);
            var charge = rows["FITID20240305001"];
            // This assertion reads valueDate, not Date: the FITID carries 20240305 while valueDate
            // is 6 March.
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)charge["valueDate"]);
            Assert.Equal(-25.99m, (decimal)charge["Amount"]);
            Assert.Equal("DEBIT", charge["TRNTYPE"]);
            Assert.Equal("AMAZON.COM AMZN.COM/BILL WA", charge["Payee"]);
            var payment = rows["FITID20240307001"];
            Assert.Equal(100m, (decimal)payment["Amount"]);
            Assert.Equal("CREDIT", payment["TRNTYPE"]);
            // A missing payee is stored as DBNull.Value, the DataRow marker for an empty field,
            // not as null or an empty string.
            Assert.Equal(DBNull.Value, payment["Payee"]);
            Assert.Equal("Credit Card", TheProgram.Account(form)["AcType"]);
            // 74.01 = 100 - 25.99, the two rows' sum.
            Assert.Equal(74.01m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>A row whose amount cannot be read is reported, also when the other rows load.</summary>
        [Fact]
        public void DiscoverReportsUnreadableRowBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "Discover.dll", "056/056bad.csv");
            // Both readable rows load; the unreadable one is left out of the rows and reported
            // instead.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240307001" }, rows.Keys.OrderBy(k => k));
            // This importer's message begins with "Error parsing file.", which differs from the
            // DBS prefix, so each test matches its own importer's text.
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Error parsing file."));
        }

        /// <summary>The account comes from the file name; a file without a balance column starts at 0.</summary>
        [Theory]
        [InlineData("058/Statement_12345678.csv", 2, "12345678", 987.5)]
        [InlineData("058/058nobal.csv", 1, "1234567890", 0)]
        public void FirstDirectLoadsWithAndWithoutBalance(string file, int count, string account, double balance)
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "FirstDirect.dll", file);
            // Two rows in the named statement, one in the file without a balance column;
            // FITID20240305001 is the same Tesco booking in both.
            Assert.Equal(count, rows.Count);
            var tesco = rows["FITID20240305001"];
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)tesco["Date"]);
            Assert.Equal(-12.5m, (decimal)tesco["Amount"]);
            Assert.Equal("DEBIT", tesco["TRNTYPE"]);
            Assert.Equal("TESCO STORES", tesco["Payee"]);
            Assert.Equal("TESCO STORES - LONDON", tesco["Memo"]);
            // The first case expects the digits from the file name Statement_12345678.csv; the
            // second file's name has no such number and expects 1234567890.
            Assert.Equal(account, TheProgram.Account(form)["Name"]);
            Assert.Equal((decimal)balance, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>
        /// Halifax card: the charge is negated and checked by valueDate, the card reference lands
        /// in Reference, and the expected balance 87.5 equals 100 - 12.5.
        /// </summary>
        [Fact]
        public void HalifaxLoadsChargeAndPayment()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "HalifaxCC.dll", "060/060.csv");
            Assert.Equal(2, rows.Count);
            var charge = rows["FITID20240305001"];
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)charge["valueDate"]);
            Assert.Equal(-12.5m, (decimal)charge["Amount"]);
            Assert.Equal("DEBIT", charge["TRNTYPE"]);
            Assert.Equal("TESCO STORES 1234 LONDON", charge["Payee"]);
            Assert.Equal("12345678", charge["Reference"]);
            Assert.Equal(100m, (decimal)rows["FITID20240307001"]["Amount"]);
            Assert.Equal("CREDIT", rows["FITID20240307001"]["TRNTYPE"]);
            Assert.Equal("Credit Card", TheProgram.Account(form)["AcType"]);
            Assert.Equal(87.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>The first line names currency and account; the closing-balance footer gives the balance.</summary>
        [Fact]
        public void DaltazaHKLoadsWithdrawalAndDeposit()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "DALTAZAHK.dll", "063/063.csv");
            Assert.Equal(2, rows.Count);
            var purchase = rows["FITID20240305001"];
            Assert.Equal(-120.5m, (decimal)purchase["Amount"]);
            Assert.Equal("DEBIT", purchase["TRNTYPE"]);
            Assert.Equal("PARKNSHOP", purchase["Payee"]);
            // Currency and account from the first line are copied into each row, not only into the
            // account row.
            Assert.Equal("HKD", purchase["Currency"]);
            Assert.Equal("123-456789-001", purchase["Account"]);
            Assert.Equal(20000m, (decimal)rows["FITID20240306001"]["Amount"]);
            Assert.Equal("CREDIT", rows["FITID20240306001"]["TRNTYPE"]);
            Assert.Equal("Current / Checking", TheProgram.Account(form)["AcType"]);
            // The two rows sum to 19879.5 (20000 - 120.5), so the expected 29879.5 can only come
            // from the closing-balance footer.
            Assert.Equal(29879.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>FITIDs come from the sequence number; an expense's payee is its second detail segment.</summary>
        [Fact]
        public void INGBELoadsExpenseAndIncome()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "INGBE.dll", "065/065.csv");
            Assert.Equal(2, rows.Count);
            // Keys here are "ID" plus the date and the file's sequence number, not the
            // FITID-plus-counter form that other importers produce.
            var expense = rows["ID2024030500123"];
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)expense["Date"]);
            Assert.Equal(-12.5m, (decimal)expense["Amount"]);
            Assert.Equal("DEBIT", expense["TRNTYPE"]);
            Assert.Equal("COLRUYT GENT", expense["Payee"]);
            var income = rows["ID2024030600124"];
            Assert.Equal(1500m, (decimal)income["Amount"]);
            // For income the payee is checked as the counterparty name, and the memo carries the
            // transfer text.
            Assert.Equal("ACME NV", income["Payee"]);
            Assert.Equal("Salaris maart", income["Memo"]);
            Assert.Equal("EUR", TheProgram.Account(form)["Currency"]);
            // 1487.5 = 1500 - 12.5.
            Assert.Equal(1487.5m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>IBAN, period and balance come from the lines above the header.</summary>
        [Fact]
        public void INGDELoadsPeriodAndBalance()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "INGDE.dll", "066/066.csv");
            Assert.Equal(2, rows.Count);
            var debit = rows["FITID20240305001"];
            Assert.Equal(-12.5m, (decimal)debit["Amount"]);
            Assert.Equal("DEBIT", debit["TRNTYPE"]);
            Assert.Equal("REWE Markt", debit["Payee"]);
            // The transfer gets XFER rather than DEBIT although its amount is negative, so TRNTYPE
            // is not chosen by sign alone.
            Assert.Equal("XFER", rows["FITID20240306001"]["TRNTYPE"]);
            Assert.Equal(-500m, (decimal)rows["FITID20240306001"]["Amount"]);
            Assert.Equal("1234567890", TheProgram.Account(form)["Name"]);
            // 1234.56 is not the rows' sum (-512.5), so it is read from the lines above the
            // header.
            Assert.Equal(1234.56m, (decimal)TheProgram.Account(form)["Balance"]);
            // The whole month, 1 to 31 March, comes from the period line; it is wider than the
            // rows' own 5 and 6 March.
            Assert.Equal((new DateTime(2024, 3, 1), new DateTime(2024, 3, 31)), Period(form));
        }

        /// <summary>Without the period line the statement still loads, and its rows give the period.</summary>
        [Fact]
        public void INGDEWithoutPeriodLineTakesPeriodFromRows()
        {
            using var form = TheProgram.Start();
            Assert.Equal(2, Load(form, "INGDE.dll", "066/066noperiod.csv").Count);
            // Without the period line the period narrows to the first and last row dates, 5 and 6
            // March.
            Assert.Equal((new DateTime(2024, 3, 5), new DateTime(2024, 3, 6)), Period(form));
        }

        /// <summary>A three-column charge with a pound sign is negated; a payment thanking the customer is not.</summary>
        [Fact]
        public void JohnLewisLoadsCharge()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "JLPCard.dll", "067/067.csv");
            Assert.Equal(2, rows.Count);
            var charge = rows["FITID20240305001"];
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)charge["Date"]);
            Assert.Equal(-12.5m, (decimal)charge["Amount"]);
            Assert.Equal("DEBIT", charge["TRNTYPE"]);
            Assert.Equal("AMAZON MARKETPLACE", charge["Payee"]);
            var payment = rows["FITID20240306001"];
            // The payment keeps its positive sign and is typed CREDIT.
            Assert.Equal(100m, (decimal)payment["Amount"]);
            Assert.Equal("CREDIT", payment["TRNTYPE"]);
            Assert.Equal("Credit Card", TheProgram.Account(form)["AcType"]);
        }

        /// <summary>The importer asks whether to flip signs; the default answer (No) keeps them.</summary>
        [Fact]
        public void BravenexLoadsUnflippedAmounts()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "Bravenex.dll", "070/070.csv");
            // The prompt is recorded in Dialogs, which shows that the importer did ask; only the
            // start of the text is matched.
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Flip values"));
            Assert.Equal(2, rows.Count);
            var coffee = rows["FITID20240305001"];
            // Date keeps the time of day, 08:15.
            Assert.Equal(new DateTime(2024, 3, 5, 8, 15, 0), (DateTime)coffee["Date"]);
            Assert.Equal(-2.45m, (decimal)coffee["Amount"]);
            Assert.Equal("DEBIT", coffee["TRNTYPE"]);
            Assert.Equal("TIM HORTONS #1234", coffee["Payee"]);
            Assert.Equal(100m, (decimal)rows["FITID20240306001"]["Amount"]);
            // The masked card number is used as the account name as given: twelve asterisks and
            // the last four digits.
            Assert.Equal("************1234", TheProgram.Account(form)["Name"]);
            // 97.55 equals 100 - 2.45, which holds only with the signs unflipped; flipped, it
            // would be -97.55.
            Assert.Equal(97.55m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>The balance is the one on the account's first line.</summary>
        [Fact]
        public void MarcusLoadsInterestAndDeposit()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "Marcus.dll", "071/071.csv");
            Assert.Equal(2, rows.Count);
            // These FITIDs carry a time part, 120000, between the date and the counter.
            var interest = rows["FITID20240305120000001"];
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)interest["Date"]);
            Assert.Equal(1.23m, (decimal)interest["Amount"]);
            Assert.Equal("CREDIT", interest["TRNTYPE"]);
            Assert.Equal("Interest", interest["Memo"]);
            // The deposit's FITID carries 20240301, the date it was booked.
            Assert.Equal(5000m, (decimal)rows["FITID20240301120000001"]["Amount"]);
            Assert.Equal("*12345678", TheProgram.Account(form)["Name"]);
            Assert.Equal("Savings / Deposit", TheProgram.Account(form)["AcType"]);
            // 5001.23 is also the two rows' sum (5000 + 1.23).
            Assert.Equal(5001.23m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>Through the importer's own file dialog; account and currency come from each line.</summary>
        [Fact]
        public void MayBankLoadsAccountLayout()
        {
            using var form = TheProgram.Start();
            var rows = Load(form, "MayBank.dll", "072/072a.csv");
            Assert.Equal(2, rows.Count);
            var transfer = rows["FITID20240305001"];
            Assert.Equal(new DateTime(2024, 3, 5), (DateTime)transfer["Date"]);
            Assert.Equal(-150m, (decimal)transfer["Amount"]);
            Assert.Equal("DEBIT", transfer["TRNTYPE"]);
            Assert.Equal("IBG TRANSFER TO ALI", transfer["Memo"]);
            Assert.Equal("REF001", transfer["Reference"]);
            // Currency is taken from each line, so it appears on the row itself.
            Assert.Equal("MYR", transfer["Currency"]);
            Assert.Equal(3000m, (decimal)rows["FITID20240306001"]["Amount"]);
            Assert.Equal("CREDIT", rows["FITID20240306001"]["TRNTYPE"]);
            Assert.Equal("5140123456", TheProgram.Account(form)["Name"]);
            // 1234.56 is not the rows' sum (3000 - 150 = 2850), so it is read from the file.
            Assert.Equal(1234.56m, (decimal)TheProgram.Account(form)["Balance"]);
        }
    }
}
