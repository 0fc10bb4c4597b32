// Stand-in for the Sage 200 SDK (see README.md): the session, the company data and the query
// filters that the project's code calls. It serves the companies listed in SageCompanies.xml beside
// the program; their customers and ledger entries live in memory while the process runs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Sage.Accounting.Common;
using Sage.Accounting.NominalLedger;
using Sage.Accounting.SalesLedger;
using Sage.Accounting.TaxModule;

namespace Sage.Common.Data
{
    public enum FilterOperator
    {
        Equal
    }
}

namespace Sage.ObjectStore
{
    using Sage.Common.Data;

    public class Filter
    {
        private readonly string _property;
        private readonly object _value;

        /// <summary>
        /// The operator argument is dropped here and Matches always tests equality, whereas the
        /// Sage 200 SDK's filters apply the operator they are given.
        /// </summary>
        public Filter(string property, FilterOperator filterOperator, object value)
        {
            _property = property;
            _value = value;
        }

        internal bool Matches(object item)
        {
            var actual = item.GetType().GetProperty(_property).GetValue(item);
            if (actual == null || _value == null) return Equals(actual, _value);
            return Equals(actual, Convert.ChangeType(_value, actual.GetType()));
        }
    }

    public class Query
    {
        public List<Filter> Filters { get; } = new List<Filter>();
    }

    /// <summary>A view of a company's records that applies its Query.Filters when counted or enumerated.</summary>
    public abstract class FilteredCollection<T> : IEnumerable<T>
    {
        private readonly IEnumerable<T> _records;

        protected FilteredCollection(IEnumerable<T> records)
        {
            _records = records;
        }

        public Query Query { get; } = new Query();

        public int Count => this.Count<T>();

        public IEnumerator<T> GetEnumerator() =>
            _records.Where(record => Query.Filters.All(filter => filter.Matches(record))).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Sage.Accounting
{
    public enum CreateInstrumentTypeEnum
    {
        SalesInvoice,
        CreateSalesCreditNoteInstrument
    }

    /// <summary>The process's one session with Sage 200.</summary>
    public class Application
    {
        public const string DataFile = "SageCompanies.xml";

        private static List<Company> _companies;
        private static bool _connected;
        private static Company _activeCompany;

        public bool Connected => _connected;

        public IEnumerable<Company> Companies => _connected ? _companies : throw new InvalidOperationException("Not connected to Sage 200.");

        public Company ActiveCompany
        {
            get => _activeCompany;
            set => _activeCompany = _connected ? value : throw new InvalidOperationException("Not connected to Sage 200.");
        }

        /// <summary>Logs on; the company data is read at the first log-on and kept for the process.</summary>
        public void Connect()
        {
            if (_companies == null) _companies = Company.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DataFile));
            _connected = true;
        }

        public void Disconnect()
        {
            _connected = false;
            _activeCompany = null;
        }

        internal static Company Current => _activeCompany ?? throw new InvalidOperationException("No Sage 200 company is active.");
    }

    public class Company
    {
        internal readonly Dictionary<string, Salutation> Salutations = new Dictionary<string, Salutation>();
        internal readonly Dictionary<short, TaxCode> TaxCodes = new Dictionary<short, TaxCode>();
        internal readonly HashSet<string> Accounts = new HashSet<string>();
        internal readonly Dictionary<string, Customer> Customers = new Dictionary<string, Customer>();
        internal readonly List<PostedSalesAccountEntry> SalesEntries = new List<PostedSalesAccountEntry>();
        internal readonly List<PostedNominalAccountEntry> PostedEntries = new List<PostedNominalAccountEntry>();
        internal readonly List<PendingCurrentNominalAccountEntry> PendingCurrentEntries = new List<PendingCurrentNominalAccountEntry>();
        internal readonly List<PendingDeferredNominalAccountEntry> PendingDeferredEntries = new List<PendingDeferredNominalAccountEntry>();

        public string Name { get; private set; }

        internal static List<Company> Load(string path) =>
            XDocument.Load(path).Root.Elements("Company").Select(element =>
            {
                var company = new Company { Name = (string)element.Attribute("Name") };
                foreach (var code in element.Elements("Salutation").Select(e => (string)e.Attribute("Code")))
                    company.Salutations[code] = new Salutation { Code = code };
                foreach (var code in element.Elements("TaxCode").Select(e => (short)(int)e.Attribute("Code")))
                    company.TaxCodes[code] = new TaxCode { Code = code };
                foreach (var e in element.Elements("Account"))
                    company.Accounts.Add(AccountKey((string)e.Attribute("Reference"), (string)e.Attribute("CostCentre"), (string)e.Attribute("Department")));
                return company;
            }).ToList();

        private static string AccountKey(string reference, string costCentre, string department) =>
            string.Join("|", reference ?? "", costCentre ?? "", department ?? "");

        /// <summary>Throws unless the company has the nominal account that the specification names.</summary>
        internal NominalSpecification CheckAccount(NominalSpecification specification)
        {
            if (specification == null || !Accounts.Contains(AccountKey(specification.Reference, specification.CostCentre, specification.Department)))
                throw new Exception("The account specified does not exist.");
            return specification;
        }
    }
}
