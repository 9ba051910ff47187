/*
 * HTTP clients for JSON services that record their calls as transaction log entries.
 * Proxy<TResponse> sends GET requests, and Proxy<TResponse, TRequest> sends POST requests with a
 * JSON body, including one over HttpClient with no timeout. Each request method builds a
 * TransactionLogDto with status STARTED, the URL and the request data, and takes its operation id
 * from ProxyTool.GetOperation. After the call it sets the status to CORRECT, ERROR or INTERRUPTED
 * and saves the entry through TransactionService under DatabaseSemaphore. It then either returns
 * the deserialized body or throws a wrapping Exception whose message ProxyTool.GetErrorDescription
 * builds.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.IO;
using Newtonsoft.Json;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Monitor.Entity;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Monitor.Repository;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos;
using co.gov.FENDANEX.Standalone.NET.Common.Business;
using co.gov.FENDANEX.Standalone.NET.Common.Data;
using co.gov.FENDANEX.Standalone.NET.Common.Data.Repository;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools
{
    /// <summary>
    /// Typed GET client; the JSON response body is deserialized into TResponse.
    /// </summary>
    public class Proxy<TResponse> : IProxy<TResponse>
    {

        /// <summary>
        /// Built over a BridgeContext that belongs to this proxy instance alone; the three
        /// repositories share that context.
        /// </summary>
        private readonly TransactionService _transactionService;
        /// <summary>
        /// Milliseconds passed to HttpWebRequest.Timeout; -1 means no timeout.
        /// </summary>
        private int _requestTimeout = -1;

        /// <summary>
        /// Gets and sets the request timeout. By default is -1
        /// </summary>
        public int RequestTimeout
        {
            get => _requestTimeout;
            set => _requestTimeout = value;
        }

        public Proxy()
        {
            var ctx = new BridgeContext();
            var
            operationRepo = new OperationRepository(ctx);
            var transactionRepo = new TransactionLogRepository(ctx);
            var transactionDetailRepo = new TransactionDetailRepository(ctx);

            _transactionService = new TransactionService(operationRepo, transactionRepo, transactionDetailRepo);
        }

        /// <summary>
        /// Takes the process-wide DatabaseSemaphore so that concurrent requests write log entries
        /// one at a time. The finally block releases it even when AddTransaction fails. Such a
        /// failure reaches the caller in place of the response or the wrapped request error.
        /// </summary>
        private void AddTransactionSafe(TransactionLogDto transaction)
        {
            DatabaseSemaphore.Instance.Wait();
            try
            {
                _transactionService.AddTransaction(transaction);
            }
            finally
            {
                DatabaseSemaphore.Instance.Release();
            }
        }

        /// <summary>
        /// Realiza una petición de tipo GET
        /// </summary>
        /// <param name="ruta"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public TResponse Get(string ruta, string token = "")
        {
            // A null header dictionary means only the optional Authorization header is sent.
            return Get(ruta, token, null);
        }

        /// <summary>
        /// Realiza una petición de tipo GET con headers adicionales
        /// </summary>
        /// <param name="ruta">URL del endpoint</param>
        /// <param name="token">Token de autorización Bearer</param>
        /// <param name="extraHeaders">Headers adicionales (nombre: valor)</param>
        /// <returns></returns>
        public TResponse Get(string ruta, string token, Dictionary<string, string> extraHeaders)
        {
            // ServicePointManager.SecurityProtocol is process-wide, so this setting also applies
            // to every other HttpWebRequest made later.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;
            HttpWebRequest httpWebRequest;
            httpWebRequest = WebRequest.Create(ruta) as HttpWebRequest;
            httpWebRequest.Method = "GET";

            // token must not be null, because Equals is called on it; the default empty string
            // sends no Authorization header.
            if (!token.Equals(string.Empty))
            {
                httpWebRequest.Headers["Authorization"] = "Bearer " + token;
            }

            // Extra headers are applied after Authorization, so a key named Authorization replaces
            // the bearer value. Restricted headers such as Accept or User-Agent throw when set
            // through this indexer.
            if (extraHeaders != null)
            {
                foreach (var header in extraHeaders)
                {
                    httpWebRequest.Headers[header.Key] = header.Value;
                }
            }

            // A GET carries no body, so the content length is fixed at zero.
            httpWebRequest.ContentLength = 0;
            httpWebRequest.Timeout = _requestTimeout;
            // The headers are captured after every header has been set, so the log shows exactly
            // what is sent.
            string headers = JsonConvert.SerializeObject(httpWebRequest.Headers);

            // Date keeps only the calendar day; StartTime keeps the full timestamp used together
            // with FinishTime.
            TransactionLogDto transaction = new TransactionLogDto()
            {
                Date = DateTime.Now.Date,
                StartTime = DateTime.Now,
                Status = TransactionStatuses.STARTED,
                Detail = new TransactionDetailDto
                {
                    RequestURL = ruta,
                    RequestHeader = headers
                }
            };
            transaction.OperationId = ProxyTool.GetOperation(ruta);

            try
            {
                // HttpWebRequest throws WebException for non-success statuses, so those calls go
                // to the catch block and never record a ResponseCode.
                using (HttpWebResponse response = (httpWebRequest.GetResponse() as HttpWebResponse))
                {
                    using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                    {
                        var responseBody = reader.ReadToEnd();
                        // The status enum is stored as its number, for example 200 for OK.
                        transaction.Detail.ResponseCode = (int?)response.StatusCode;
                        transaction.Status = TransactionStatuses.CORRECT;
                        transaction.FinishTime = DateTime.Now;

                        // Bodies over 100 KB are logged as empty, but the full body is still
                        // deserialized and returned.
                        if (ProxyTool.ValidarTamanoResponse(responseBody))
                        {
                            transaction.Detail.ResponseBody = responseBody;
                        }
                        else
                        {
                            transaction.Detail.ResponseBody = string.Empty;
                        }

                        AddTransactionSafe(transaction);
                        // The entry is saved before deserializing. If the JSON does not fit
                        // TResponse, the exception is caught below and the same entry is added
                        // again with status ERROR.
                        return JsonConvert.DeserializeObject<TResponse>(responseBody);
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure here counts as ERROR, including timeouts; unlike the POST method,
                // this GET method never marks an entry INTERRUPTED.
                transaction.Status = TransactionStatuses.ERROR;
                transaction.FinishTime = DateTime.Now;
                AddTransactionSafe(transaction);
                // The original exception is kept as InnerException, and the message names the URL.
                throw new Exception("Error en petición GET a [" + ruta + "]: " + ProxyTool.GetErrorDescription(ex), ex);
            }
        }
    }

    /// <summary>
    /// POST client; a TRequest is sent as the JSON body and the JSON reply is deserialized into
    /// TResponse.
    /// </summary>
    public class Proxy<TResponse, TRequest> : IProxy<TResponse, TRequest>
    {
        private readonly TransactionService _transactionService;
        private HttpWebResponse _response;
        /// <summary>
        /// Used by Post and GetByParam only; PostWithExtendedTimeout sets its own infinite timeout.
        /// </summary>
        private int _requestTimeout = -1;

        /// <summary>
        /// Gets and sets the request timeout. By default is -1
        /// </summary>
        public int RequestTimeout
        {
            get => _requestTimeout;
            set => _requestTimeout = value;
        }

        public Proxy()
        {
            var ctx = new BridgeContext();
            var operationRepo = new OperationRepository(ctx);
            var transactionRepo = new TransactionLogRepository(ctx);
            var transactionDetailRepo = new TransactionDetailRepository(ctx);

            _transactionService = new TransactionService(operationRepo, transactionRepo, transactionDetailRepo);
        }

        /// <summary>
        /// Same locking as the GET client; both use the single shared DatabaseSemaphore instance.
        /// </summary>
        private void AddTransactionSafe(TransactionLogDto transaction)
        {
            DatabaseSemaphore.Instance.Wait();
            try
            {
                _transactionService.AddTransaction(transaction);
            }
            finally
            {
                DatabaseSemaphore.Instance.Release();
            }
        }

        /// <summary>
        /// Realiza una petición de tipo POST
        /// </summary>
        /// <param name="ruta"></param>
        /// <param name="entidad"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public TResponse Post(string ruta, TRequest entidad, string token = "")
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(ruta);
            httpWebRequest.ContentType = "application/json";
            httpWebRequest.Method = "POST";
            httpWebRequest.Timeout = _requestTimeout;

            // token must not be null here, because Equals is called on it.
            if (!token.Equals(string.Empty))
            {
                httpWebRequest.Headers["Authorization"] = "Bearer " + token;
            }

            // The body is serialized once, so the logged RequestBody is exactly the text written
            // to the request stream.
            string jsonEntrada = JsonConvert.SerializeObject(entidad);
            string headers = JsonConvert.SerializeObject(httpWebRequest.Headers);

            TransactionLogDto transaction = new TransactionLogDto()
            {
                Date = DateTime.Now.Date,
                StartTime = DateTime.Now,
                Status = TransactionStatuses.STARTED,
                Detail = new TransactionDetailDto
                {
                    RequestURL = ruta,
                    RequestBody = jsonEntrada,
                    RequestHeader = headers
                }
            };
            transaction.OperationId = ProxyTool.GetOperation(ruta);

            try
            {
                // Opening the request stream can already fail, for example on DNS or connection
                // errors; it is inside the try so such failures are still logged.
                using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
                {
                    streamWriter.Write(jsonEntrada);
                    streamWriter.Flush();
                    streamWriter.Close();
                }

                // A non-success status makes GetResponse throw WebException, which is handled in
                // the catch block.
                using (HttpWebResponse response = (HttpWebResponse)httpWebRequest.GetResponse())
                {
                    using (var streamReader = new StreamReader(response.GetResponseStream()))
                    {
                        var responseBody = streamReader.ReadToEnd();
                        transaction.Detail.ResponseCode = (int?)response.StatusCode;
                        transaction.Status = TransactionStatuses.CORRECT;
                        transaction.FinishTime = DateTime.Now;

                        if (ProxyTool.ValidarTamanoResponse(responseBody))
                        {
                            transaction.Detail.ResponseBody = responseBody;
                        }
                        else
                        {
                            transaction.Detail.ResponseBody = string.Empty;
                        }

                        AddTransactionSafe(transaction);
                        return JsonConvert.DeserializeObject<TResponse>(responseBody);
                    }
                }
            }
            catch (Exception ex)
            {
                // The whole exception text, including the type, message, inner exceptions and
                // stack, is searched case-sensitively for the cancellation message. A match is
                // recorded as INTERRUPTED instead of ERROR.
                if (ex.ToString().Contains(MensajesError.ERROR_OPERACION_CANCELADA))
                {
                    transaction.Status = TransactionStatuses.INTERRUPTED;
                }
                else 
                {
                    transaction.Status = TransactionStatuses.ERROR;
                }

                transaction.FinishTime = DateTime.Now;
                AddTransactionSafe(transaction);
                throw new Exception("Error en petición POST a [" + ruta + "]: " + ProxyTool.GetErrorDescription(ex), ex);
            }
        }

        /// <summary>
        /// Realiza una petición de tipo GET y recibe un objeto como parametro
        /// </summary>
        /// <param name="ruta"></param>
        /// <param name="param"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public TResponse GetByParam(string ruta, TRequest param, string token = "")
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;
            var httpWebRequest = (HttpWebRequest)WebRequest.Create(ruta);
            httpWebRequest.ContentType = "application/json";
            // Despite the method name, this sends a POST with a JSON body, just like Post.
            httpWebRequest.Method = "POST";
            httpWebRequest.Timeout = _requestTimeout;

            if (!token.Equals(string.Empty))
            {
                httpWebRequest.Headers["Authorization"] = "Bearer " + token;
            }

            string jsonEntrada = JsonConvert.SerializeObject(param);
            string headers = JsonConvert.SerializeObject(httpWebRequest.Headers);

            TransactionLogDto transaction = new TransactionLogDto()
            {
                Date = DateTime.Now.Date,
                StartTime = DateTime.Now,
                Status = TransactionStatuses.STARTED,
                Detail = new TransactionDetailDto
                {
                    RequestURL = ruta,
                    RequestBody = jsonEntrada,
                    RequestHeader = headers
                }
            };
            transaction.OperationId = ProxyTool.GetOperation(ruta);

            try
            {
                using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
                {
                    streamWriter.Write(jsonEntrada);
                    streamWriter.Flush();
                    streamWriter.Close();
                }

                using (HttpWebResponse response = (HttpWebResponse)httpWebRequest.GetResponse())
                {
                    using (var streamReader = new StreamReader(response.GetResponseStream()))
                    {
                        var responseBody = streamReader.ReadToEnd();
                        transaction.Detail.ResponseCode = (int?)response.StatusCode;
                        transaction.Status = TransactionStatuses.CORRECT;
                        transaction.FinishTime = DateTime.Now;

                        if (ProxyTool.ValidarTamanoResponse(responseBody))
                        {
                            transaction.Detail.ResponseBody = responseBody;
                        }
                        else
                        {
                            transaction.Detail.ResponseBody = string.Empty;
                        }

                        AddTransactionSafe(transaction);
                        return JsonConvert.DeserializeObject<TResponse>(responseBody);
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike Post, cancellations are not told apart here and are recorded as ERROR.
                transaction.Status = TransactionStatuses.ERROR;
                transaction.FinishTime = DateTime.Now;
                AddTransactionSafe(transaction);
                throw new Exception("Error en petición POST a [" + ruta + "]: " + ProxyTool.GetErrorDescription(ex), ex);
            }
        }

        /// <summary>
        /// Realiza una petición POST con timeout extendido (infinito) para operaciones largas
        /// </summary>
        /// <param name="url"></param>
        /// <param name="data"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        public string PostWithExtendedTimeout(string url, string data, string token = "")
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;
            // A new HttpClient is created and disposed for each call; RequestTimeout does not
            // apply here.
            using (var httpClient = new System.Net.Http.HttpClient())
            {
                // Timeout infinito para consultas largas
                httpClient.Timeout = System.Threading.Timeout.InfiniteTimeSpan;

                // IsNullOrEmpty is used, so unlike the other methods, a null token is accepted
                // here.
                if (!string.IsNullOrEmpty(token))
                {
                    httpClient.DefaultRequestHeaders.Authorization =
                        new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", token);
                }

                // data is sent as a JSON string literal, the same text that is logged as jsonEntrada.
                var content = new System.Net.Http.StringContent(JsonConvert.SerializeObject(data),
                    System.Text.Encoding.UTF8, "application/json");

                string jsonEntrada = JsonConvert.SerializeObject(data);

                // No RequestHeader is logged for this method.
                var transaction = new TransactionLogDto()
                {
                    Date = DateTime.Now.Date,
                    StartTime = DateTime.Now,
                    Status = TransactionStatuses.STARTED,
                    Detail = new TransactionDetailDto
                    {
                        RequestURL = url,
                        RequestBody = jsonEntrada
                    }
                };
                transaction.OperationId = ProxyTool.GetOperation(url);

                try
                {
                    // .Result blocks the caller and wraps failures in AggregateException. A
                    // non-success status is recorded with its code and thrown as an error.
                    System.Net.Http.HttpResponseMessage response = httpClient.PostAsync(url, content).Result;
                    var responseBody = response.Content.ReadAsStringAsync().Result;

                    transaction.Detail.ResponseCode = (int?)response.StatusCode;
                    // EnsureSuccessStatusCode throws HttpRequestException directly, not wrapped,
                    // and the catch block records it as ERROR.
                    response.EnsureSuccessStatusCode();
                    transaction.Status = TransactionStatuses.CORRECT;
                    transaction.FinishTime = DateTime.Now;

                    if (ProxyTool.ValidarTamanoResponse(responseBody))
                    {
                        transaction.Detail.ResponseBody = responseBody;
                    }
                    else
                    {
                        transaction.Detail.ResponseBody = string.Empty;
                    }

                    AddTransactionSafe(transaction);

                    // Limpiar comillas si la respuesta viene envuelta en ellas
                    if (responseBody.StartsWith("\"") && responseBody.EndsWith("\""))
                    {
                        // Only the outer quotes are removed; for a body such as "abc" the result
                        // is abc, and escape sequences inside are left as they are.
                        responseBody = responseBody.Substring(1, responseBody.Length - 2);
                    }

                    return responseBody;
                }
                catch (Exception ex)
                {
                    if (ex.ToString().Contains(MensajesError.ERROR_OPERACION_CANCELADA))
                    {
                        transaction.Status = TransactionStatuses.INTERRUPTED;
                    }
                    else
                    {
                        transaction.Status = TransactionStatuses.ERROR;
                    }
                    transaction.FinishTime = DateTime.Now;
                    AddTransactionSafe(transaction);

                    // Obtener la excepción original del AggregateException
                    var realException = ex is AggregateException aggEx ? aggEx.InnerException ?? ex : ex;
                    // Passing realException as the inner exception drops the AggregateException
                    // wrapper from the chain that callers see.
                    throw new Exception("Error en petición POST a [" + url + "]: " + ProxyTool.GetErrorDescription(realException), realException);
                }
            }
        }

        /// <summary>
        /// Cierra la petición HTTP
        /// </summary>
        public void Dispose()
        {
            _response?.Dispose();
        }
    }

    /// <summary>
    /// Shared helpers for both proxy classes: checking the response size, building error text and
    /// mapping a URL to an operation id.
    /// </summary>
    class ProxyTool
    {
        /// <summary>
        /// Valida que el tamaño del response no supere 100Kb.
        /// </summary>
        public static bool ValidarTamanoResponse(string response)
        {
            // UTF-8 bytes are counted, not characters: 102400 bytes is 100 KiB, so 60000
            // characters of ñ, at 2 bytes each, give 120000 bytes and return false.
            return System.Text.Encoding.UTF8.GetBytes(response).Length <= 102400;
        }

        /// <summary>
        /// For a WebException that carries a response, the body is read as JSON and, when it has
        /// descripcionRespuesta, the result is "Message - descripcion". If reading or parsing
        /// fails, or the field is missing, the plain exception message is returned. Reading uses up
        /// the response stream, so it cannot be read again later.
        /// </summary>
        public static string GetErrorDescription(Exception ex)
        {
            //si el error es remoto, consulta el detalle
            if (ex is WebException webEx && webEx.Response != null)
            {
                try
                {
                    using (var responseStream = webEx.Response.GetResponseStream())
                    {
                        if (responseStream != null)
                        {
                            using (var reader = new StreamReader(responseStream))
                            {
                                string responseJson = reader.ReadToEnd();
                                if (!string.IsNullOrEmpty(responseJson))
                                {
                                    dynamic? data = JsonConvert.DeserializeObject<dynamic>(responseJson);
                                    if (data != null && data?.descripcionRespuesta != null)
                                    {
                                        return string.Format("{0} - {1}", ex.Message, data?.descripcionRespuesta);
                                    }
                                }
                            }
                        }
                    }
                }
                catch
                {
                    // Ignorar errores al leer la respuesta
                }
            }

            return ex.Message;
        }

        /// <summary>
        /// The first matching path fragment wins, so the order of the checks matters. For example,
        /// a URL containing /referencias/ultima-version/ gives 8. A URL with no match gets 5, the
        /// same as /generarEV.
        /// </summary>
        public static int GetOperation(string ruta)
        {
            int operation = 5;

            if (ruta.Contains("/generarEV")) operation = 5;
            else if (ruta.Contains("/generarLlave")) operation = 6;
            else if (ruta.Contains("/referencias/proveedor/version")) operation = 7;
            else if (ruta.Contains("/referencias/ultima-version/")) operation = 8;
            else if (ruta.Contains("/referencias/descargar/")) operation = 9;
            else if (ruta.Contains("/geocoding/coordenadas-autoridad-transito/")) operation = 10;
            else if (ruta.Contains("/parametricas/obtener-configuracion-cifrada")) operation = 14;

            return operation;
        }
    }
}
