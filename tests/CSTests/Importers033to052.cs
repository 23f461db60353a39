/*
 * Loads sample files into the program through each importer plug-in and checks what ends up in the
 * transaction and account tables. One theory has a data row per plug-in and checks the row count,
 * the first and last rows, the single account and its closing balance. The facts that follow check
 * the statement period, foreign-currency amounts, and how bad or empty files are reported. Every
 * test starts its own form, loads with TheProgram.Load, and reads results through TheProgram.Rows,
 * ByFitid and Account. Error reports are read from TheProgram.Dialogs and TheProgram.Status.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using OFX_and_QIF_Writer;

namespace CSTests
{
    /// <summary>
    /// The C# importers 033 to 052 load their samples through their buttons in the program.
    /// </summary>
    public class Importers033to052
    {
        /// <summary>
        /// Header (and title or trailer) lines are skipped; the first and last rows, the one account
        /// (the rows' own) and its closing balance are as the file gives them.
        /// </summary>
        [Theory]
        [InlineData("BrimFinancial.dll", "033/033.csv", 2, "2024-03-05", -4.50, "DEBIT", "Memo", "COFFEE SHOP #123  - JANE DOE", 100.00, "CREDIT", "1234567890", 95.50)]
        [InlineData("BWBank.dll", "034/034.csv", 2, "2024-03-05", -12.34, "DEBIT", "Payee", "EDEKA MARKT", -750.00, "XFER", "DE12345678901234567890", -762.34)]
        [InlineData("C6Bank.dll", "035/035.csv", 2, "2024-03-05", 150.00, "CREDIT", "Memo", "PIX RECEBIDO JOAO", -25.50, "DEBIT", "*12345678", 1150.00)]
        [InlineData("CaixaBR.dll", "037/037.csv", 2, "2024-03-05", -45.90, "DEBIT", "Reference", "000123", 100.00, "CREDIT", "1234567890", 1304.10)]
        [InlineData("CapitalOnTap.dll", "039/039.csv", 2, "2024-03-06", -12.99, "DEBIT", "Payee", "Amazon", 500.00, "CREDIT", "1234567890", 487.01)]
        [InlineData("CitiCostco.dll", "041/041.csv", 3, "2024-03-05", -54.21, "DEBIT", "Payee", "COSTCO WHSE", 200.00, "CREDIT", "1234567890", 141.29)]
        [InlineData("Clydesdale.dll", "042/042.csv", 3, "2024-03-05", -12.50, "DEBIT", "Payee", "TESCO STORES", 100.00, "CREDIT", "1234567890", 1067.50)]
        [InlineData("ComDirect.dll", "043/043.csv", 2, "2024-03-05", -45.00, "DEBIT", "Payee", "Stadtwerke", -500.00, "DEBIT", "1234567890EUR", 1234.56, "Bauer GmbH")]
        [InlineData("CommonWealthBankAU.dll", "046/046.csv", 2, "2024-03-05", -89.00, "DIRECTDEBIT", "Reference", "123456", -100.00, "XFER", "1234567890", 1234.56)]
        [InlineData("CommunityFinancial.dll", "047/047.csv", 2, "2024-03-05", -45.67, "DEBIT", "Memo", "POS PURCHASE WALMART", -100.00, "DEBIT", "0001234567", 1954.33)]
        [InlineData("Cooperative.dll", "048/048.csv", 2, "2024-03-05", -12.50, "DEBIT", "Memo", "TESCO STORES 1234", 1500.00, "CREDIT", "12345678", 987.50)]
        [InlineData("CoopUK.dll", "049/049a.csv", 1, "2024-03-05", -12.50, "DEBIT", "Payee", "SHOP LTD", -12.50, "DEBIT", "12345678", -12.50)]
        [InlineData("CoopUK.dll", "049/049b.csv", 2, "2024-03-05", -45.00, "DIRECTDEBIT", "Payee", "BRITISH GAS", 500.00, "DIRECTDEP", "089300 12345678", 1455.00)]
        [InlineData("CoventryBS.dll", "050/050.csv", 2, "2024-03-05", 1.23, "CREDIT", "Memo", "Interest", -100.00, "DEBIT", "*****12345678", 901.23)]
        [InlineData("CSOB.dll", "051/051.csv", 1, "2024-03-05", -1250.50, "DEBIT", "Payee", "ALBERT CR", -1250.50, "DEBIT", "123456789", 10500.00)]
        [InlineData("DanskDK.dll", "052/052.csv", 1, "2024-03-05", -123.45, "DEBIT", "Memo", "Netto Kobenhavn", -123.45, "DEBIT", "1234567890", 10234.55)]
        public void LoadsStatement(string dll, string file, int count, string date, double amount, string type, string column, string text,
                                   double lastAmount, string lastType, string account, double balance, string lastText = null)
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, dll, TheProgram.Data(file));
            // Rows are read in table order, so rows[0] and rows[count - 1] are the first and last
            // rows as the importer added them.
            var rows = TheProgram.Rows(form).Rows;
            Assert.Equal(count, rows.Count);
            // The date arrives as a string because attributes cannot hold a DateTime. ParseExact
            // with the invariant culture keeps the expected value the same on any machine.
            Assert.Equal(DateTime.ParseExact(date, "yyyy-MM-dd", CultureInfo.InvariantCulture), (DateTime)rows[0]["Date"]);
            // Amounts arrive as doubles and are cast to decimal. For example, -4.50 becomes -4.5m,
            // which compares equal to the stored -4.50m.
            Assert.Equal((decimal)amount, (decimal)rows[0]["Amount"]);
            Assert.Equal(type, rows[0]["TRNTYPE"]);
            // The column parameter chooses which text field is checked (Memo, Payee or Reference),
            // since importers put the descriptive text in different columns.
            Assert.Equal(text, rows[0][column]);
            // When count is 1, the first and last rows are the same row. That is why the CoopUK
            // 049a, CSOB and DanskDK data rows repeat the first amount and type as the last ones.
            Assert.Equal((decimal)lastAmount, (decimal)rows[count - 1]["Amount"]);
            Assert.Equal(lastType, rows[count - 1]["TRNTYPE"]);
            // Only the ComDirect data row passes lastText ("Bauer GmbH"); the other rows leave it
            // null and skip this check.
            if (lastText != null) Assert.Equal(lastText, rows[count - 1][column]);
            Assert.Equal(account, rows[0]["Account"]);
            // Single fails if the importer created no account or more than one, so this also
            // asserts exactly one account.
            var acct = TheProgram.Accounts(form).Rows.Cast<DataRow>().Single();
            Assert.Equal(account, acct["Name"]);
            Assert.Equal((decimal)balance, (decimal)acct["Balance"]);
        }

        /// <summary>The file runs newest first; the period shown is its earliest to its latest date.</summary>
        [Fact]
        public void CapitalOnTapPeriodIsEarliestToLatest()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "CapitalOnTap.dll", TheProgram.Data("039/039.csv"));
            // The second cell of DataGridView2 holds the period dates: row 0 is the start and row
            // 1 is the end. The theory's CapitalOnTap row shows the file's first row is
            // 2024-03-06, yet the start here must be 2024-03-04.
            var grid = (DataGridView)form.Controls.Find("DataGridView2", true).Single();
            Assert.Equal(new DateTime(2024, 3, 4), (DateTime)grid.Rows[0].Cells[1].Value);
            Assert.Equal(new DateTime(2024, 3, 6), (DateTime)grid.Rows[1].Cells[1].Value);
        }

        /// <summary>A purchase made in a foreign currency is booked at the account amount, not the original one.</summary>
        [Fact]
        public void CapitalOnTapForeignPurchaseTakesAccountAmount()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "CapitalOnTap.dll", TheProgram.Data("039/039fx.csv"));
            var rows = TheProgram.ByFitid(form);
            // The FITID here carries a time part (120000), unlike the date-plus-counter keys of
            // the other importers.
            var cafe = rows["FITID20240307120000001"];
            Assert.Equal(-8.60m, (decimal)cafe["Amount"]);
            Assert.Equal(TheProgram.Account(form)["Currency"], cafe["Currency"]);
            Assert.Equal(-12.99m, (decimal)rows["FITID20240306120000001"]["Amount"]);
            // The balance is the sum of the two account amounts: -12.99 + -8.60 = -21.59.
            Assert.Equal(-21.59m, (decimal)TheProgram.Account(form)["Balance"]);
        }

        /// <summary>Citi Costco: a dated row with neither debit nor credit is reported, and the other rows load.</summary>
        [Fact]
        public void CitiCostcoReportsRowWithoutAmountBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "CitiCostco.dll", TheProgram.Data("041/041blank.csv"));
            var rows = TheProgram.ByFitid(form);
            // Only the rows dated the 5th and 7th load; the row without an amount is absent, not
            // stored as zero.
            Assert.Equal(new[] { "FITID20240305001", "FITID20240307001" }, rows.Keys.OrderBy(k => k));
            Assert.Equal(145.79m, (decimal)TheProgram.Account(form)["Balance"]);
            // This importer's report starts "Error(s) parsing file.", while Cooperative's below
            // starts "Errors loading file.", so each prefix must match its importer exactly.
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Error(s) parsing file."));
        }

        /// <summary>Cooperative: a dated line whose amount cannot be read is reported, and the other lines load.</summary>
        [Fact]
        public void CooperativeReportsUnreadableAmountBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "Cooperative.dll", TheProgram.Data("048/048bad.csv"));
            Assert.Equal(new[] { "FITID20240305001", "FITID20240307001" }, TheProgram.ByFitid(form).Keys.OrderBy(k => k));
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Errors loading file."));
        }

        /// <summary>A bad amount, an empty file and a file without transactions load nothing and are reported.</summary>
        [Theory]
        [InlineData("CitiCostco.dll", "041/041bad.csv", "Error(s) parsing file.")]
        [InlineData("CoventryBS.dll", "050/050empty.csv", "Error parsing file.")]
        [InlineData("CoventryBS.dll", "050/050nohdr.csv", "No transactions found.")]
        public void BadFileIsReported(string dll, string file, string report)
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, dll, TheProgram.Data(file));
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count);
            // Dialogs and status text are joined into one string, so each data row passes whether
            // its report appears in a dialog or in the status bar. Contains here matches a
            // substring.
            Assert.Contains(report, string.Join("\n", TheProgram.Dialogs) + "\n" + TheProgram.Status(form));
        }

        /// <summary>ComDirect: a header without an "Umsatz in" column loads no rows and ends in no script error.</summary>
        [Fact]
        public void ComDirectWithoutAmountColumnLoadsNothing()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "ComDirect.dll", TheProgram.Data("043/043noamount.csv"));
            Assert.Equal(0, TheProgram.Rows(form).Rows.Count);
            // Empty dialogs and a status message together show the missing column is treated as an
            // empty statement, not as an error.
            Assert.Empty(TheProgram.Dialogs);
            Assert.Contains("No transactions found.", TheProgram.Status(form));
        }

        /// <summary>ComDirect: a malformed line is reported, also when the other lines load.</summary>
        [Fact]
        public void ComDirectReportsMalformedLineBesideLoadedOnes()
        {
            using var form = TheProgram.Start();
            TheProgram.Load(form, "ComDirect.dll", TheProgram.Data("043/043malformed.csv"));
            // Two rows load despite the malformed line, and the error dialog is still shown.
            Assert.Equal(2, TheProgram.Rows(form).Rows.Count);
            Assert.Contains(TheProgram.Dialogs, d => d.StartsWith("Error parsing file."));
        }
    }
}
