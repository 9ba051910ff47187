/*
 * Opens the bridge's local SQLite database and writes call records to it through three
 * repositories. BridgeContext keeps only a connection string. Each repository method gets its own
 * connection from Open, runs one command and disposes it, so no connection or transaction is
 * shared between calls. TransactionService calls them in order: OperationRepository.Exists, then
 * TransactionLogRepository.Add, then TransactionDetailRepository.Add with the returned id.
 */
using Microsoft.Data.Sqlite;

namespace co.gov.FENDANEX.Standalone.NET.Common.Data
{
    /// <summary>
    /// The bridge's local SQLite database: FendanexBridge.db beside the program unless another file
    /// is given. Its tables (Schema.sql) are made when it is first opened.
    /// </summary>
    public class BridgeContext
    {
        private readonly string _connectionString;

        /// <summary>
        /// AppContext.BaseDirectory is the folder of the running application, so the database file
        /// sits beside the program.
        /// </summary>
        public BridgeContext() : this(Path.Combine(AppContext.BaseDirectory, "FendanexBridge.db")) { }

        public BridgeContext(string databaseFile)
        {
            // The builder produces a correctly quoted "Data Source=..." string. By the provider's
            // default mode, a missing file is created on open.
            _connectionString = new SqliteConnectionStringBuilder { DataSource = databaseFile }.ToString();
            // The resource name must match exactly. When it is not found,
            // GetManifestResourceStream gives null, the ! only silences the compiler, and the
            // StreamReader constructor throws.
            using var schema = new StreamReader(typeof(BridgeContext).Assembly.GetManifestResourceStream("FendanexBridge.Schema.sql")!);
            using var connection = Open();
            using var command = connection.CreateCommand();
            // The whole script runs as one command text on every construction, so it must be able
            // to run again against an existing database without failing.
            command.CommandText = schema.ReadToEnd();
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// The caller owns the returned open connection and must dispose it.
        /// </summary>
        public SqliteConnection Open()
        {
            var connection = new SqliteConnection(_connectionString);
            connection.Open();
            return connection;
        }
    }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.Data.Repository
{
    using co.gov.FENDANEX.Standalone.NET.Common.DTO.Monitor.Entity;

    public class OperationRepository
    {
        private readonly BridgeContext _context;

        public OperationRepository(BridgeContext context) { _context = context; }

        public bool Exists(int id)
        {
            using var connection = _context.Open();
            using var command = connection.CreateCommand();
            command.CommandText = "SELECT COUNT(*) FROM Operation WHERE Id = $id";
            command.Parameters.AddWithValue("$id", id);
            // COUNT(*) returns a 64-bit integer. Any count above zero, including duplicate rows
            // with the same Id, counts as existing.
            return Convert.ToInt64(command.ExecuteScalar()) > 0;
        }
    }

    public class TransactionLogRepository
    {
        private readonly BridgeContext _context;

        public TransactionLogRepository(BridgeContext context) { _context = context; }

        /// <summary>Stores the transaction and gives its new id.</summary>
        public long Add(TransactionLogDto transaction)
        {
            using var connection = _context.Open();
            using var command = connection.CreateCommand();
            // ExecuteScalar returns the first value of the first result set that has rows. The
            // INSERT returns none, so the value comes from the SELECT. last_insert_rowid is per
            // connection, and this connection has done only this insert, so the id is this row's.
            command.CommandText = "INSERT INTO TransactionLog (Date, StartTime, FinishTime, Status, OperationId) VALUES ($date, $start, $finish, $status, $operation); SELECT last_insert_rowid();";
            command.Parameters.AddWithValue("$date", transaction.Date);
            command.Parameters.AddWithValue("$start", transaction.StartTime);
            // The cast to object? gives both sides of ?? one type. A null FinishTime becomes
            // DBNull.Value, which writes SQL NULL.
            command.Parameters.AddWithValue("$finish", (object?)transaction.FinishTime ?? DBNull.Value);
            command.Parameters.AddWithValue("$status", (int)transaction.Status);
            command.Parameters.AddWithValue("$operation", transaction.OperationId);
            return Convert.ToInt64(command.ExecuteScalar());
        }
    }

    public class TransactionDetailRepository
    {
        private readonly BridgeContext _context;

        public TransactionDetailRepository(BridgeContext context) { _context = context; }

        public void Add(long transactionLogId, TransactionDetailDto detail)
        {
            using var connection = _context.Open();
            using var command = connection.CreateCommand();
            command.CommandText = "INSERT INTO TransactionDetail (TransactionLogId, RequestURL, RequestHeader, RequestBody, ResponseCode, ResponseBody) VALUES ($log, $url, $header, $body, $code, $response)";
            // This runs on a separate connection with no shared transaction. If it fails, the
            // TransactionLog row already inserted remains without a detail.
            command.Parameters.AddWithValue("$log", transactionLogId);
            command.Parameters.AddWithValue("$url", detail.RequestURL);
            command.Parameters.AddWithValue("$header", (object?)detail.RequestHeader ?? DBNull.Value);
            command.Parameters.AddWithValue("$body", (object?)detail.RequestBody ?? DBNull.Value);
            command.Parameters.AddWithValue("$code", (object?)detail.ResponseCode ?? DBNull.Value);
            command.Parameters.AddWithValue("$response", (object?)detail.ResponseBody ?? DBNull.Value);
            command.ExecuteNonQuery();
        }
    }
}
