/*
 * Implements the WCF contract by forwarding each call to one static `API` instance, which every
 * call shares. String arguments are parsed as XML into a `DataSet`, and the first table is passed
 * on, or that table's first row when a single row is expected. Dates and keys are passed through
 * unchanged.
 */
using Sage200APIHelper;
using Sage200APIHelper.Helpers;
using System;
using System.Data;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Description;
using System.Xml;

namespace Sage200API
{
    public class Service : IService
    {
        /// <summary>
        /// Static, so every `Service` instance the host creates works with this same `API` object
        /// and whatever connection state it holds.
        /// </summary>
        private static readonly API _api = new API();

        public SageAPIResult OpenConnection(string companyName)
        {
            return _api.OpenConnection(companyName);
        }

        public SageAPIResult CloseConnection()
        {
            return _api.CloseConnection();
        }

        public SageAPIResult ValidateCustomer(string key, string clientDataRow, string clientContactData)
        {
            return _api.ValidateCustomer(key, XmlToDataRow(clientDataRow), XmlToDataTable(clientContactData));
        }

        public SageAPIResult PopulateInvoiceList(string key, DateTime? sageYearFromDate, DateTime? sageYearToDate)
        {
            return _api.PopulateInvoiceList(key, sageYearFromDate, sageYearToDate);
        }

        public SageAPIResult ValidateClientInvoice(string key, string clientInvoiceDataRow)
        {
            return _api.ValidateClientInvoice(key, XmlToDataRow(clientInvoiceDataRow));
        }

        public SageAPIResult PopulateJournalList(string key, DateTime? sageYearFromDate, DateTime? sageYearToDate)
        {
            return _api.PopulateJournalList(key, sageYearFromDate, sageYearToDate);
        }

        public SageAPIResult ValidateJournal(string key, string journalDataRow)
        {
            return _api.ValidateJournal(key, XmlToDataRow(journalDataRow));
        }

        public SageAPIResult PostCustomer(string key, string clientDataRow, string clientContactData)
        {
            return _api.PostCustomer(key, XmlToDataRow(clientDataRow), XmlToDataTable(clientContactData));
        }

        public SageAPIResult PostClientInvoice(string key, string invoiceDataRow, string exportTaxData, string nominalData)
        {            
            // The three XML arguments are parsed separately, each into its own `DataSet`.
            return _api.PostClientInvoice(key, XmlToDataRow(invoiceDataRow), XmlToDataTable(exportTaxData), XmlToDataTable(nominalData));
        }

        public SageAPIResult PostJournal(string key, string journalItemData)
        {
            return _api.PostJournal(key, XmlToDataTable(journalItemData));
        }

        private DataSet XmlToDataSet(string xml)
        {
            var stringReader = new StringReader(xml);
            // With DTD processing prohibited, a document that contains a DTD makes the reader
            // throw. The null resolver keeps external resources from being fetched. A null `xml`
            // argument makes `StringReader` throw `ArgumentNullException`.
            var xmlReader = XmlReader.Create(stringReader, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });
            var ds = new DataSet();
            ds.ReadXml(xmlReader);
            return ds;
        }

        private DataTable XmlToDataTable(string xml)
        {
            // Only the first table is used, and XML that yields no tables throws
            // `IndexOutOfRangeException`.
            return XmlToDataSet(xml).Tables[0];
        }

        private DataRow XmlToDataRow(string xml)
        {
            // Only the first row is used, so extra rows are ignored and an empty table throws
            // `IndexOutOfRangeException`.
            return XmlToDataTable(xml).Rows[0];
        }

    }
}
