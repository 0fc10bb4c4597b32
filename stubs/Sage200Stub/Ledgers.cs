// Stand-in for the Sage 200 SDK (see README.md): the ledger types, factories and instruments that the
// project's code calls, working on the active company of Sage.Accounting.Application. Every factory
// throws while no company is active.
using System;
using System.Collections.Generic;
using System.Linq;
using Sage.Accounting.Common;
using Sage.Accounting.TaxModule;
using Sage.Accounting.TradeLedger;
using Sage.ObjectStore;
using Company = Sage.Accounting.Company;
using SageSession = Sage.Accounting.Application;

namespace Sage.Accounting.TaxModule
{
    /// <summary>
    /// Imitates Sage 200 ledger objects on top of the active company from SageSession.Current,
    /// which each factory reads when it builds an object. Customers move in and out of the
    /// company's Customers dictionary only as deep copies: the indexer hands back a clone, and
    /// Update stores a fresh clone under the current reference. A sales instrument's Update appends
    /// one PostedSalesAccountEntry with entry type 4 for an invoice or 5 for a credit note, copying
    /// the header values and customer but neither analysis list. A manual journal's Validate
    /// refuses an empty or unbalanced set of lines, and Update does not call it. Update files each
    /// line as a deferred pending entry when the instrument date is after today, or otherwise as a
    /// posted entry whose NominalCode is built from the line's nominal specification.
    /// </summary>
    public class TaxCode
    {
        public short Code { get; internal set; }
    }

    public class TaxCodeFactory
    {
        public static TaxCodeFactory Factory { get; } = new TaxCodeFactory();

        /// <summary>The company's tax code, or null when it has none of that code.</summary>
        public TaxCode FetchTaxCodeWithCode(short code) =>
            SageSession.Current.TaxCodes.TryGetValue(code, out var taxCode) ? taxCode : null;
    }
}

namespace Sage.Accounting.Common
{
    public class Salutation
    {
        public string Code { get; internal set; }
    }

    public class SalutationFactory
    {
        public static SalutationFactory Factory { get; } = new SalutationFactory();

        public Salutation FetchWithSalutationCode(string code) =>
            SageSession.Current.Salutations.TryGetValue(code ?? "", out var salutation)
                ? salutation
                : throw new ArgumentException($"The salutation code '{code}' does not exist.");
    }

    public class NominalSpecification
    {
        public string Reference { get; internal set; }
        public string CostCentre { get; internal set; }
        public string Department { get; internal set; }
    }

    public class NominalSpecificationFactory
    {
        public static NominalSpecificationFactory Factory { get; } = new NominalSpecificationFactory();

        public NominalSpecification CreateNew(string reference, string costCentre, string department)
        {
            _ = SageSession.Current;
            return new NominalSpecification { Reference = reference ?? "", CostCentre = costCentre ?? "", Department = department ?? "" };
        }
    }
}

namespace Sage.Accounting.TradeLedger
{
    public class NominalAnalysisItem
    {
        private NominalSpecification _nominalSpecification;

        public string Narrative { get; set; }
        public decimal Amount { get; set; }

        /// <summary>Refuses an account that the active company lacks.</summary>
        public NominalSpecification NominalSpecification
        {
            get => _nominalSpecification;
            set => _nominalSpecification = SageSession.Current.CheckAccount(value);
        }
    }

    public class TaxAnalysisItem
    {
        public TaxCode TaxCode { get; set; }
        public decimal Goods { get; set; }
        public decimal TaxAmount { get; set; }
    }

    /// <summary>An instrument's analysis lines: a new instrument holds one empty line.</summary>
    public class AnalysisItems<T> where T : new()
    {
        private readonly List<T> _items = new List<T> { new T() };

        public T First => _items[0];

        public T AddNew()
        {
            var item = new T();
            _items.Add(item);
            return item;
        }
    }

    public class NominalAnalysisItems : AnalysisItems<NominalAnalysisItem>
    {
    }

    public class TaxAnalysisItems : AnalysisItems<TaxAnalysisItem>
    {
    }
}

namespace Sage.Accounting.SalesLedger
{
    public class Address
    {
        private string _addressLine1, _addressLine2, _addressLine3, _addressLine4, _city, _county, _country, _postCode;

        public string AddressLine1 { get => _addressLine1 ?? ""; set => _addressLine1 = value; }
        public string AddressLine2 { get => _addressLine2 ?? ""; set => _addressLine2 = value; }
        public string AddressLine3 { get => _addressLine3 ?? ""; set => _addressLine3 = value; }
        public string AddressLine4 { get => _addressLine4 ?? ""; set => _addressLine4 = value; }
        public string City { get => _city ?? ""; set => _city = value; }
        public string County { get => _county ?? ""; set => _county = value; }
        public string Country { get => _country ?? ""; set => _country = value; }
        public string PostCode { get => _postCode ?? ""; set => _postCode = value; }

        internal Address Clone() => (Address)MemberwiseClone();
    }

    public class Telephone
    {
        private string _countryCode, _areaCode, _subscriberNumber;

        public string ValueCountryCode { get => _countryCode ?? ""; set => _countryCode = value; }
        public string ValueAreaCode { get => _areaCode ?? ""; set => _areaCode = value; }
        public string ValueSubscriberNumber { get => _subscriberNumber ?? ""; set => _subscriberNumber = value; }

        internal Telephone Clone() => (Telephone)MemberwiseClone();
    }

    public class Email
    {
        private string _value;

        public string Value { get => _value ?? ""; set => _value = value; }

        internal Email Clone() => (Email)MemberwiseClone();
    }

    public class CustomerContact
    {
        private string _firstName, _lastName;

        public string FirstName { get => _firstName ?? ""; set => _firstName = value; }
        public string LastName { get => _lastName ?? ""; set => _lastName = value; }
        public Salutation Salutation { get; set; }
        public Telephone DefaultTelephone { get; private set; } = new Telephone();
        public Email DefaultEmail { get; private set; } = new Email();

        internal CustomerContact Clone()
        {
            var copy = (CustomerContact)MemberwiseClone();
            copy.DefaultTelephone = DefaultTelephone.Clone();
            copy.DefaultEmail = DefaultEmail.Clone();
            return copy;
        }
    }

    public class CustomerContacts : List<CustomerContact>
    {
        public CustomerContact AddNew(Customer customer)
        {
            var contact = new CustomerContact();
            Add(contact);
            return contact;
        }
    }

    /// <summary>
    /// A copy of a ledger customer: changes reach the company's ledger only through Update.
    /// </summary>
    public class Customer
    {
        private readonly Company _company;
        private string _reference, _name, _subscriberNumber, _areaCode, _countryCode;

        internal Customer(Company company)
        {
            _company = company;
        }

        public string Reference { get => _reference ?? ""; set => _reference = value; }
        public string Name { get => _name ?? ""; set => _name = value; }
        public string MainTelephoneSubscriberNumber { get => _subscriberNumber ?? ""; set => _subscriberNumber = value; }
        public string MainTelephoneAreaCode { get => _areaCode ?? ""; set => _areaCode = value; }
        public string MainTelephoneCountryCode { get => _countryCode ?? ""; set => _countryCode = value; }
        public Address MainAddress { get; private set; } = new Address();
        public CustomerContacts Contacts { get; private set; } = new CustomerContacts();

        /// <summary>Saves the customer to the ledger, adding it when its reference is new.</summary>
        public void Update()
        {
            if (Reference == "") throw new InvalidOperationException("A customer needs a reference.");
            _company.Customers[Reference] = Clone();
        }

        internal Customer Clone()
        {
            var copy = (Customer)MemberwiseClone();
            copy.MainAddress = MainAddress.Clone();
            copy.Contacts = new CustomerContacts();
            copy.Contacts.AddRange(Contacts.Select(contact => contact.Clone()));
            return copy;
        }
    }

    public class Customers
    {
        private readonly Company _company;

        internal Customers(Company company)
        {
            _company = company;
        }

        /// <summary>The ledger customer of that reference, or null.</summary>
        public Customer this[string reference] =>
            _company.Customers.TryGetValue(reference ?? "", out var customer) ? customer.Clone() : null;
    }

    public class CustomersFactory
    {
        public static CustomersFactory Factory { get; } = new CustomersFactory();

        public Customers CreateNew() => new Customers(SageSession.Current);
    }

    public class CustomerFactory
    {
        public static CustomerFactory Factory { get; } = new CustomerFactory();

        public Customer CreateNew() => new Customer(SageSession.Current);
    }

    public class PostedSalesAccountEntry
    {
        public int EntryType { get; internal set; }
        public string InstrumentNo { get; internal set; }
        public string SecondReferenceNo { get; internal set; }
        public DateTime InstrumentDate { get; internal set; }
        public DateTime PostedDate { get; internal set; }
        public decimal NetValue { get; internal set; }
        public decimal TaxValue { get; internal set; }
        public Customer Customer { get; internal set; }
    }

    public class PostedSalesAccountEntries : FilteredCollection<PostedSalesAccountEntry>
    {
        internal PostedSalesAccountEntries(Company company) : base(company.SalesEntries)
        {
        }
    }

    public class PostedSalesAccountEntriesFactory
    {
        public static PostedSalesAccountEntriesFactory Factory { get; } = new PostedSalesAccountEntriesFactory();

        public PostedSalesAccountEntries CreateNew() => new PostedSalesAccountEntries(SageSession.Current);
    }

    /// <summary>A new sales invoice or credit note; Update posts it to the sales ledger.</summary>
    public abstract class SalesInstrument
    {
        private readonly Company _company;
        private readonly int _entryType;

        internal SalesInstrument(Company company, int entryType)
        {
            _company = company;
            _entryType = entryType;
        }

        public Customer Customer { get; set; }
        public decimal NetValue { get; set; }
        public decimal TaxValue { get; set; }
        public DateTime PostedDate { get; set; }
        public DateTime InstrumentDate { get; set; }
        public string InstrumentNo { get; set; }
        public string SecondReferenceNo { get; set; }
        public NominalAnalysisItems NominalAnalysisItems { get; } = new NominalAnalysisItems();
        public TaxAnalysisItems TaxAnalysisItems { get; } = new TaxAnalysisItems();

        public void Update()
        {
            if (Customer == null) throw new InvalidOperationException("The instrument has no customer.");
            _company.SalesEntries.Add(new PostedSalesAccountEntry
            {
                EntryType = _entryType,
                InstrumentNo = InstrumentNo,
                SecondReferenceNo = SecondReferenceNo,
                InstrumentDate = InstrumentDate,
                PostedDate = PostedDate,
                NetValue = NetValue,
                TaxValue = TaxValue,
                Customer = Customer
            });
        }
    }

    public class SalesInvoiceInstrument : SalesInstrument
    {
        internal SalesInvoiceInstrument(Company company) : base(company, 4)
        {
        }
    }

    public class SalesCreditNoteInstrument : SalesInstrument
    {
        internal SalesCreditNoteInstrument(Company company) : base(company, 5)
        {
        }
    }

    public class SalesModule
    {
        private readonly Company _company;

        internal SalesModule(Company company)
        {
            _company = company;
        }

        public SalesInstrument CreateInstrument(CreateInstrumentTypeEnum type) =>
            type == CreateInstrumentTypeEnum.CreateSalesCreditNoteInstrument
                ? (SalesInstrument)new SalesCreditNoteInstrument(_company)
                : new SalesInvoiceInstrument(_company);
    }

    public class SalesModuleFactory
    {
        public static SalesModuleFactory Factory { get; } = new SalesModuleFactory();

        public SalesModule Fetch() => new SalesModule(SageSession.Current);
    }
}

namespace Sage.Accounting.NominalLedger
{
    public class NominalCode
    {
        public string Reference { get; internal set; }
        public string CostCentreCode { get; internal set; }
        public string DepartmentCode { get; internal set; }
    }

    public abstract class NominalAccountEntry
    {
        public DateTime PostedDate { get; internal set; }
        public string InstrumentNo { get; internal set; }
        public DateTime InstrumentDate { get; internal set; }
        public string Narrative { get; internal set; }
        public decimal DebitValue { get; internal set; }
        public decimal CreditValue { get; internal set; }
    }

    public class PostedNominalAccountEntry : NominalAccountEntry
    {
        public NominalCode NominalCode { get; internal set; }
    }

    public abstract class PendingNominalAccountEntry : NominalAccountEntry
    {
        public NominalSpecification NominalSpecification { get; internal set; }
    }

    public class PendingCurrentNominalAccountEntry : PendingNominalAccountEntry
    {
    }

    public class PendingDeferredNominalAccountEntry : PendingNominalAccountEntry
    {
    }

    public class PostedNominalAccountEntries : FilteredCollection<PostedNominalAccountEntry>
    {
        internal PostedNominalAccountEntries(Company company) : base(company.PostedEntries)
        {
        }
    }

    public class PendingCurrentNominalAccountEntries : FilteredCollection<PendingCurrentNominalAccountEntry>
    {
        internal PendingCurrentNominalAccountEntries(Company company) : base(company.PendingCurrentEntries)
        {
        }
    }

    public class PendingDeferredNominalAccountEntries : FilteredCollection<PendingDeferredNominalAccountEntry>
    {
        internal PendingDeferredNominalAccountEntries(Company company) : base(company.PendingDeferredEntries)
        {
        }
    }

    public class PostedNominalAccountEntriesFactory
    {
        public static PostedNominalAccountEntriesFactory Factory { get; } = new PostedNominalAccountEntriesFactory();

        public PostedNominalAccountEntries CreateNew() => new PostedNominalAccountEntries(SageSession.Current);
    }

    public class PendingCurrentNominalAccountEntriesFactory
    {
        public static PendingCurrentNominalAccountEntriesFactory Factory { get; } = new PendingCurrentNominalAccountEntriesFactory();

        public PendingCurrentNominalAccountEntries CreateNew() => new PendingCurrentNominalAccountEntries(SageSession.Current);
    }

    public class PendingDeferredNominalAccountEntriesFactory
    {
        public static PendingDeferredNominalAccountEntriesFactory Factory { get; } = new PendingDeferredNominalAccountEntriesFactory();

        public PendingDeferredNominalAccountEntries CreateNew() => new PendingDeferredNominalAccountEntries(SageSession.Current);
    }

    public class NominalJournalInstrumentItem
    {
        private NominalSpecification _nominalSpecification;

        public string Narrative { get; set; }
        public decimal DebitAmount { get; set; }
        public decimal CreditAmount { get; set; }

        /// <summary>Refuses an account that the active company lacks.</summary>
        public NominalSpecification NominalSpecification
        {
            get => _nominalSpecification;
            set => _nominalSpecification = SageSession.Current.CheckAccount(value);
        }
    }

    /// <summary>A manual nominal journal: Update posts its lines, or defers them when dated after today.</summary>
    public class NominalManualJournalInstrument
    {
        private readonly Company _company;
        private readonly List<NominalJournalInstrumentItem> _items = new List<NominalJournalInstrumentItem>();

        internal NominalManualJournalInstrument(Company company)
        {
            _company = company;
        }

        public string InstrumentItemNarrative { get; set; }
        public string InstrumentNo { get; set; }
        public DateTime InstrumentDate { get; set; }

        public NominalJournalInstrumentItem CreateNewInstrumentItem()
        {
            var item = new NominalJournalInstrumentItem();
            _items.Add(item);
            return item;
        }

        public void Validate()
        {
            if (_items.Count == 0) throw new InvalidOperationException("The journal has no lines.");
            decimal debits = _items.Sum(item => item.DebitAmount), credits = _items.Sum(item => item.CreditAmount);
            if (debits != credits) throw new InvalidOperationException($"The journal does not balance: debits {debits}, credits {credits}.");
        }

        public void Update()
        {
            foreach (var item in _items)
            {
                var narrative = string.IsNullOrEmpty(item.Narrative) ? InstrumentItemNarrative : item.Narrative;
                var specification = item.NominalSpecification;
                if (InstrumentDate.Date > DateTime.Today)
                {
                    _company.PendingDeferredEntries.Add(new PendingDeferredNominalAccountEntry
                    {
                        PostedDate = DateTime.Today, InstrumentNo = InstrumentNo, InstrumentDate = InstrumentDate, Narrative = narrative,
                        DebitValue = item.DebitAmount, CreditValue = item.CreditAmount, NominalSpecification = specification
                    });
                }
                else
                {
                    _company.PostedEntries.Add(new PostedNominalAccountEntry
                    {
                        PostedDate = DateTime.Today, InstrumentNo = InstrumentNo, InstrumentDate = InstrumentDate, Narrative = narrative,
                        DebitValue = item.DebitAmount, CreditValue = item.CreditAmount,
                        NominalCode = new NominalCode { Reference = specification.Reference, CostCentreCode = specification.CostCentre, DepartmentCode = specification.Department }
                    });
                }
            }
        }
    }

    public class NominalManualJournalInstrumentFactory
    {
        public static NominalManualJournalInstrumentFactory Factory { get; } = new NominalManualJournalInstrumentFactory();

        public NominalManualJournalInstrument CreateNew() => new NominalManualJournalInstrument(SageSession.Current);
    }
}
