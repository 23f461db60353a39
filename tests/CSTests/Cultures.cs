/*
 * Checks that two importers read statements the same way when the current thread runs under the
 * de-DE culture (German month names, comma as the decimal mark). Each test starts the program
 * through TheProgram.Start and saves the thread's culture and UI culture. It then switches both to
 * de-DE, loads a sample, and asserts on the parsed rows or on the account balance. A finally block
 * always restores both cultures, so later tests on the same thread do not run under de-DE.
 */
using System;
using System.Globalization;
using System.Threading;

namespace CSTests
{
    /// <summary>
    /// Statements load the same on a machine whose month names are German and whose decimal mark
    /// is a comma (de-DE).
    /// </summary>
    public class Cultures
    {
        [Theory]
        [InlineData("Clydesdale.dll", "042/042.csv", 3)]
        [InlineData("StarlingBank.dll", "098/098.csv", 2)]
        public void StatementLoadsUnderAGermanCulture(string dll, string file, int count)
        {
            using var form = TheProgram.Start();
            var thread = Thread.CurrentThread;
            var (culture, uiCulture) = (thread.CurrentCulture, thread.CurrentUICulture);
            // Both cultures are set because parsing follows CurrentCulture and month names can
            // follow either. Under de-DE, a parse that uses the current culture reads '.' as a
            // group mark, so "12.5" would not give -12.5.
            thread.CurrentCulture = thread.CurrentUICulture = new CultureInfo("de-DE");
            try
            {
                var rows = TheProgram.LoadRows(form, dll, file);
                Assert.Equal(count, rows.Count);
                // Both data rows expect 5 March 2024 as the first date, so one check covers both
                // importers.
                Assert.Equal(new DateTime(2024, 3, 5), (DateTime)rows[0]["Date"]);
                Assert.Equal(-12.5m, (decimal)rows[0]["Amount"]);
            }
            finally
            {
                (thread.CurrentCulture, thread.CurrentUICulture) = (culture, uiCulture);
            }
        }

        /// <summary>Amounts and balances given with a decimal point keep their value under de-DE.</summary>
        [Theory]
        [InlineData("AugustBank.dll", "017/august.csv", 987.50)]
        [InlineData("AugustBank.dll", "017/august-simple.csv", 87.50)]
        [InlineData("MetroUK.dll", "076/076a.csv", 1027.50)]
        [InlineData("MetroUK.dll", "076/076b.csv", 1222.06)]
        public void BalanceUnderAGermanCulture(string dll, string file, double balance)
        {
            using var form = TheProgram.Start();
            var thread = Thread.CurrentThread;
            var (culture, uiCulture) = (thread.CurrentCulture, thread.CurrentUICulture);
            thread.CurrentCulture = thread.CurrentUICulture = new CultureInfo("de-DE");
            try
            {
                TheProgram.LoadRows(form, dll, file);
                // Attribute arguments cannot be decimal, so the balance arrives as a double and is
                // cast here. For example, 987.50 becomes 987.5m, which equals 987.50m because
                // decimal equality ignores scale.
                Assert.Equal((decimal)balance, (decimal)TheProgram.Account(form)["Balance"]);
            }
            finally
            {
                (thread.CurrentCulture, thread.CurrentUICulture) = (culture, uiCulture);
            }
        }
    }
}
