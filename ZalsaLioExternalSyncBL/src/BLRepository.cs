/*
 * Wraps the BlInfoApiWrapper client session behind IBLRepository, so export providers can post or
 * put projects, documents, customers, suppliers, orders, journals and supplier invoices
 * synchronously. Every public method reads ClientSession, which runs GetClientSession. A cached
 * session is reused until its expiry passes. Otherwise the repository connects with the client id
 * and secret, checks the public key against the listed clients and opens a new session. Each call
 * then blocks on the store's task until it finishes.
 */
using BlInfoApiWrapper;
using BlInfoApiWrapper.Dto;
using Melroro.Tools.RestApi.RestAPICallers;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL
{
	public interface IBLRepository
	{
		PutProjectResponseItem UpdateProject(PutProjectRequestItem project);
		PostProjectResponseItem PostProject(PostProjectRequestItem project);
        PostDocumentResponseItem PostDocument(byte[] document, string name, String fileName);
        PutCustomerResponseItem UpdateCustomer(PutCustomerRequestItem customer);
        PostCustomerResponseItem PostCustomer(PostCustomerRequestItem customer);
        PostSupplierResponseItem PostSupplier(PostSupplierRequestItem supplier);
        PostOrderResponseItem PostOrder(PostOrderRequestItem order);
        PostJournalResponseItem PostJournal(PostJournalRequestItem journal);
        PostSupplierInvoiceResponseItem PostSupplierInvoice(PostSupplierInvoiceRequestItem supplierInvoice);
	}

	public class BLRepository : RestApiCaller, IBLRepository
	{
		private readonly string _clientId;
		private readonly string _clientSecret;
		private readonly string _publicKey;

		/// <summary>
		/// The cached session and its expiry are set together, and only after a successful
		/// authentication. A null expiry forces a new login.
		/// </summary>
		private ClientSession _clientSession;
		private DateTime? _clientSessionValidTo;

		private ClientSession ClientSession => GetClientSession();

        /// <summary>
        /// With this constructor _publicKey stays null, so GetClientSession accepts only a listed
        /// client whose PublicKey is also null.
        /// </summary>
        public BLRepository(string clientId, string clientSecret) : base(null)
		{
			_clientId = clientId;
			_clientSecret = clientSecret;
		}

        public BLRepository(string clientId, string clientSecret, string publicKey) : base(null)
        {
            _clientId = clientId;
            _clientSecret = clientSecret;
            _publicKey = publicKey;
        }

        private ClientSession GetClientSession()
		{
			// Reuses the session while the local clock is still before the expiry set below.
			if (_clientSession != null && _clientSessionValidTo != null && _clientSessionValidTo > DateTime.Now)
				return _clientSession;

			AuthenticationSession authenticationSession = SessionFactory.GetAuthenticationSession(_clientId, _clientSecret);

			// A false result from Connect throws inside the try, so the catch below also catches
			// that exception and rethrows a new one with the message appended. .Result wraps task
			// failures in AggregateException, and that wrapper's message is what gets appended.
			try
			{
				if (!authenticationSession.Connect().Result)
					throw new BLAuthenticationException($"Can\'t authenticate with client id: {_clientId}.");
			}
			catch (Exception e)
			{
				throw new BLAuthenticationException($"Can\'t authenticate with client id: {_clientId}. {e.Message}");
			}

			// Fails unless one of the listed clients has exactly the configured public key. The
			// comparison is ordinal string equality.
			if(authenticationSession.CommonStore.GetClientsAsync().Result.ToList().FirstOrDefault(x=>x.PublicKey==_publicKey)==null) 
				throw new BLAuthenticationException("Invalid public key");
            
            _clientSession = SessionFactory.GetClientSession(authenticationSession, _publicKey);

			// Validity runs for 55 minutes from now on the local clock. After that, the next call
			// authenticates again from scratch.
			_clientSessionValidTo = DateTime.Now.AddMinutes(55);

			return _clientSession;
		}

        public PutProjectResponseItem UpdateProject(PutProjectRequestItem project)
        {
            return ClientSession.ProjectStore.Put(project).Result;
        }

        public PostProjectResponseItem PostProject(PostProjectRequestItem project)
        {
            return ClientSession.ProjectStore.Post(project).Result;
        }

        public PostDocumentResponseItem PostDocument(byte[] document, string name, string fileName)
        {
            // GetAwaiter().GetResult() rethrows the original exception, while .Result in the other
            // methods wraps failures in AggregateException.
            return ClientSession.DocumentStore.Post(document,name,fileName).GetAwaiter().GetResult();
        }

        public PutCustomerResponseItem UpdateCustomer(PutCustomerRequestItem customer)
        {
            return ClientSession.CustomerStore.Put(customer).Result;
        }

        public PostCustomerResponseItem PostCustomer(PostCustomerRequestItem customer)
        {
            return ClientSession.CustomerStore.Post(customer).Result;
        }

        public PostSupplierResponseItem PostSupplier(PostSupplierRequestItem supplier)
        {
            return ClientSession.SupplierStore.Post(supplier).Result;
        }

        public PostOrderResponseItem PostOrder(PostOrderRequestItem order)
        {
            return ClientSession.OrderStore.PostAsync(order).Result;
        }
        
        public PostJournalResponseItem PostJournal(PostJournalRequestItem journal)
        {
            return ClientSession.JournalStore.PostAsync(journal).Result;
        }

        public PostSupplierInvoiceResponseItem PostSupplierInvoice(PostSupplierInvoiceRequestItem supplierInvoice)
        {
            return ClientSession.SupplierInvoiceStore.Post(supplierInvoice).Result;
        }
    }
}
