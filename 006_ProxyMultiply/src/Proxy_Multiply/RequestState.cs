using System;
using System.Net;
using System.Threading;

namespace Proxy_Multiply
{
    /// <summary>
    /// One asynchronous test request: the callback stores the answer and signals doneRequesting.
    /// Dispose closes the event, which is why the callbacks check IsClosed before Set().
    /// </summary>
    internal class RequestState : IDisposable
    {
        public HttpWebRequest request;
        public readonly ManualResetEvent doneRequesting = new ManualResetEvent(false);
        public bool ProxyIsGood;
        public string s_Response = String.Empty;

        public void Dispose()
        {
            doneRequesting.Close();
        }
    }

    /// <summary>
    /// The result of a SOCKS test: whether the page answered through the proxy, the status text and the time in ms.
    /// </summary>
    internal class SOCKS_Response
    {
        public bool IsWorking;
        public string Response = String.Empty;
        public int Speed;
    }
}
