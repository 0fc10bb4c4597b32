/*
 * Declares the WCF contract the host exposes, in which every operation returns a `SageAPIResult`.
 * Apart from the connection calls, each operation takes a key string first. Rows and tables cross
 * the wire as XML strings, which the implementing `Service` turns back into `DataRow` and
 * `DataTable` objects.
 */
using Sage200APIHelper;
using System;
using System.ServiceModel;

namespace Sage200API
{
    [ServiceContract]
    public interface IService
    {
        [OperationContract()]
        SageAPIResult OpenConnection(string companyName);

        [OperationContract()]
        SageAPIResult CloseConnection();

        /// <summary>
        /// `clientDataRow` must be XML for a single row, and `clientContactData` must be XML for a
        /// table.
        /// </summary>
        [OperationContract()]
        SageAPIResult ValidateCustomer(string key, string clientDataRow, string clientContactData);

        /// <summary>
        /// The from and to dates are nullable, so either bound may be left out.
        /// </summary>
        [OperationContract()]
        SageAPIResult PopulateInvoiceList(string key, DateTime? sageYearFromDate, DateTime? sageYearToDate);

        [OperationContract()]
        SageAPIResult ValidateClientInvoice(string key, string clientInvoiceDataRow);

        [OperationContract()]
        SageAPIResult PopulateJournalList(string key, DateTime? sageYearFromDate, DateTime? sageYearToDate);

        [OperationContract()]
        SageAPIResult ValidateJournal(string key, string journalDataRow);

        [OperationContract()]
        SageAPIResult PostCustomer(string key, string clientDataRow, string clientContactData);

        /// <summary>
        /// Takes one invoice row plus two tables given as XML.
        /// </summary>
        [OperationContract()]
        SageAPIResult PostClientInvoice(string key, string invoiceDataRow, string exportTaxData, string nominalData);

        [OperationContract()]
        SageAPIResult PostJournal(string key, string journalItemData);
    }


}
