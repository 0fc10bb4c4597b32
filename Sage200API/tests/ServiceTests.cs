/*
 * End-to-end tests that launch the built program under Mono through the RunningService class
 * fixture and, once it reports that it has started, drive the service returned by
 * Application.GetService. Each test opens a company connection to get a key. It then posts a
 * customer, invoice or journal written as DataTable XML by Xml, and expects the matching Validate
 * call to report SageStatus.Identical. Each test class gets its own RunningService instance and so
 * its own process. Test parallelization is switched off for the assembly, so the classes run one
 * after another and two processes never run at once.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Sage200APIHelper;
using Sage200APIHelper.Helpers;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Sage200API.Tests
{
    /// <summary>Starts the built Sage200API.exe under Mono, as a user would, and stops it with Enter.</summary>
    public sealed class RunningService : IDisposable
    {
        private readonly Process _process;

        public RunningService()
        {
            // The program is expected beside the test assembly, and the working directory is set
            // to that folder.
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sage200API.exe");
            // Standard input is redirected so that Dispose can send the stop line, and standard
            // output so that the constructor can wait for the start-up line.
            _process = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, WorkingDirectory = Path.GetDirectoryName(exe)
            });
            string line;
            // Every line before the start-up message is read and discarded. If the process ends
            // without printing it, ReadLine returns null and the next assertion fails the fixture,
            // so every test in the class fails.
            while ((line = _process.StandardOutput.ReadLine()) != null && !line.StartsWith("Contoso Sage 200 API started @")) { }
            Assert.NotNull(line);
        }

        public void Dispose()
        {
            _process.StandardInput.WriteLine();
            // Allows 10000 ms, that is ten seconds, for a clean stop before the process is killed.
            if (!_process.WaitForExit(10000)) _process.Kill();
        }
    }

    public class FreshServiceTests : IClassFixture<RunningService>
    {
        [Fact]
        public void AnEmptyKeyIsRefusedBeforeAnyConnectionIsOpened()
        {
            // This class has a RunningService of its own, so the call reaches a new process on
            // which OpenConnection has not yet been called. Only the empty key is under test,
            // which is why both dates are null.
            Assert.Equal("Invalid security key", Application.GetService().PopulateJournalList("", null, null).CriticalErrorMessage);
        }
    }

    public class ServiceTests : IClassFixture<RunningService>
    {
        /// <summary>
        /// xUnit builds a new class instance for each test, so each test fetches the service again.
        /// </summary>
        private readonly IService _service = Application.GetService();

        [Fact]
        public void OpenConnectionHandsOutAKeyAndCloseConnectionCloses()
        {
            var opened = _service.OpenConnection("Contoso Ltd");

            Assert.Null(opened.CriticalErrorMessage);
            // The key must be exactly 32 lowercase hexadecimal characters and nothing else.
            Assert.Matches(new Regex("^[0-9a-f]{32}$"), opened.Key);
            // CloseConnection takes no key. The other tests leave their connections open.
            Assert.False(_service.CloseConnection().IsCriticalError);
        }

        [Fact]
        public void PostedCustomerValidatesAsIdentical()
        {
            var key = _service.OpenConnection("Contoso Ltd").Key;
            // Column types come from this row's values, so CLIENTID becomes an int column and
            // ONHOLD a bool column.
            var customer = Xml("REFERENCE,NAME,MAINTELEPHONESUBSCRIBERNUMBER,ADDRESSLINE1,ADDRESSLINE2,ADDRESSLINE3,ADDRESSLINE4,CITY,COUNTY,COUNTRY,POSTCODE,CLIENTID,ONHOLD",
                new object[] { "SVC-CUST", "Service Customer", "555 0100", "1 High Street", "Floor 2", "", "", "Leeds", "West Yorkshire", "GB", "LS1 1AA", 7, false });
            var contacts = Contacts("Ann", "Smith", "Ms", "44", "113", "496 0000", "ann@example.com");

            Assert.Null(_service.PostCustomer(key, customer, contacts).CriticalErrorMessage);
            Assert.Equal((int)Constants.SageStatus.Identical, _service.ValidateCustomer(key, customer, contacts).SageStatusID);
        }

        [Fact]
        public void PostedInvoiceValidatesAsIdentical()
        {
            var key = _service.OpenConnection("Contoso Ltd").Key;
            // The customer is posted first, and its reference SVC-INV is the REFERENCE the invoice
            // uses.
            Assert.Null(_service.PostCustomer(key, Xml("REFERENCE,NAME", new object[] { "SVC-INV", "Invoiced Customer" }),
                Contacts("Bob", "Jones", "Mr", "", "", "", "")).CriticalErrorMessage);
            var invoice = Xml("ENTRYTYPE,REFERENCE,INSTRUMENTNO,SECONDREFERENCENO,INSTRUMENTDATE,NETVALUE,TAXVALUE",
                new object[] { Sage200Constants.SALES_INVOICE, "SVC-INV", "SVC-0001", "PO-1", DateTime.Today, 100m, 20m });

            // There is one tax line (goods 100, tax 20, code 1) and one nominal line whose amount
            // of 100 equals the invoice's NETVALUE.
            var posted = _service.PostClientInvoice(key, invoice, Xml("GOODS,TAXAMOUNT,TAXCODE", new object[] { 100m, 20m, 1 }),
                Xml("NOMINALCODE,COSTCENTRE,DEPARTMENT,NARRATIVE,AMOUNT", new object[] { "4000", "", "", "Consulting", 100m }));
            Assert.Null(posted.CriticalErrorMessage);
            // The list is populated between posting and validating, over a window from yesterday
            // to tomorrow that contains today's posting.
            Assert.Null(_service.PopulateInvoiceList(key, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(1)).CriticalErrorMessage);
            Assert.Equal((int)Constants.SageStatus.Identical, _service.ValidateClientInvoice(key, invoice).SageStatusID);
        }

        [Fact]
        public void PostedJournalValidatesAsIdentical()
        {
            var key = _service.OpenConnection("Contoso Ltd").Key;
            // The two rows balance: a debit of 50 on 7500/ADM/LON and a credit of 50 on 1200, with
            // empty cost centre and department.
            var journal = Xml("INSTRUMENTDATE,NOMINALCODE,DEPARTMENTCODE,COSTCENTRECODE,NARRATIVE,DEBITVALUEEXCVAT,CREDITVALUEEXCVAT",
                new object[] { DateTime.Today, "7500", "ADM", "LON", "Service journal", 50m, 0m },
                new object[] { DateTime.Today, "1200", "", "", "Service journal", 0m, 50m });

            Assert.Null(_service.PostJournal(key, journal).CriticalErrorMessage);
            Assert.Null(_service.PopulateJournalList(key, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(1)).CriticalErrorMessage);
            Assert.Equal((int)Constants.SageStatus.Identical, _service.ValidateJournal(key, journal).SageStatusID);
        }

        /// <summary>
        /// Exactly seven values are needed. With fewer, Xml's rows[0][index] throws an index error,
        /// and with more, Rows.Add throws.
        /// </summary>
        private static string Contacts(params object[] contact) =>
            Xml("CONTACTFIRSTNAME,CONTACTLASTNAME,SALUTATION,CONTACTTELEPHONECOUNTRYCODE,CONTACTTELEPHONEAREACODE,CONTACTTELEPHONESUBSCRIBERNUMBER,CONTACTEMAIL", contact);

        /// <summary>A table as the client sends it: DataTable XML with its schema.</summary>
        private static string Xml(string columns, params object[][] rows)
        {
            // At least one row is needed, and no value in the first row may be null, because each
            // column's type is read from that row with GetType.
            var table = new DataTable("Rows");
            foreach (var (name, index) in columns.Split(',').Select((name, index) => (name, index)))
                table.Columns.Add(name, rows[0][index].GetType());
            foreach (var row in rows) table.Rows.Add(row);
            var writer = new StringWriter();
            // WriteSchema puts the column types into the XML so that the reader can rebuild typed
            // columns rather than strings.
            table.WriteXml(writer, XmlWriteMode.WriteSchema);
            return writer.ToString();
        }
    }
}
