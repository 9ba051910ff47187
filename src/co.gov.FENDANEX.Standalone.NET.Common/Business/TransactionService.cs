using co.gov.FENDANEX.Standalone.NET.Common.Data.Repository;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Monitor.Entity;

namespace co.gov.FENDANEX.Standalone.NET.Common.Business
{
    /// <summary>Records the bridge's calls to the web API in its local database.</summary>
    public class TransactionService
    {
        private readonly OperationRepository _operations;
        private readonly TransactionLogRepository _transactions;
        private readonly TransactionDetailRepository _details;

        public TransactionService(OperationRepository operations, TransactionLogRepository transactions, TransactionDetailRepository details)
        {
            _operations = operations;
            _transactions = transactions;
            _details = details;
        }

        /// <summary>Stores the transaction and its detail; the operation must be one the database knows.</summary>
        public void AddTransaction(TransactionLogDto transaction)
        {
            if (!_operations.Exists(transaction.OperationId))
            {
                throw new ArgumentException("Unknown operation " + transaction.OperationId, nameof(transaction));
            }
            long id = _transactions.Add(transaction);
            if (transaction.Detail != null)
            {
                _details.Add(id, transaction.Detail);
            }
        }
    }
}
