// Stand-in for the maker's Zenvitor.Infrastructure.Extension.XWebClient: a WebClient that sends the
// User-Agent it is given with each request, asks for the rest of a file from RangeFrom on, gives
// up on a request after Timeout ms, and tells the address the response came from (after
// redirects) through ResponseUri and GotResponseUri.
using System;
using System.Net;

namespace Zenvitor.Infrastructure.Extension
{
    public class XWebClient : WebClient
    {
        public string UserAgent { get; set; }

        /// <summary>First byte to ask for (a Range request); -1 for the whole file.</summary>
        public long RangeFrom { get; set; } = -1;

        /// <summary>Milliseconds a request may take to answer.</summary>
        public int Timeout { get; set; } = 30000;

        /// <summary>The address of the last response, after redirects.</summary>
        public Uri ResponseUri { get; private set; }

        public event EventHandler<DataEventArgs<Uri>> GotResponseUri;

        protected override WebRequest GetWebRequest(Uri address)
        {
            var request = base.GetWebRequest(address);
            var http = request as HttpWebRequest;
            if (http != null && !string.IsNullOrEmpty(UserAgent))
                http.UserAgent = UserAgent;
            if (http != null && RangeFrom >= 0)
                http.AddRange(RangeFrom);
            if (request != null)
                request.Timeout = Timeout;
            return request;
        }

        protected override WebResponse GetWebResponse(WebRequest request)
        {
            return Got(base.GetWebResponse(request));
        }

        protected override WebResponse GetWebResponse(WebRequest request, IAsyncResult result)
        {
            return Got(base.GetWebResponse(request, result));
        }

        private WebResponse Got(WebResponse response)
        {
            if (response != null && response.ResponseUri != null)
            {
                ResponseUri = response.ResponseUri;
                GotResponseUri?.Invoke(this, new DataEventArgs<Uri>(ResponseUri));
            }
            return response;
        }
    }

    /// <summary>An event's one value.</summary>
    public class DataEventArgs<T> : EventArgs
    {
        public DataEventArgs(T data)
        {
            Data = data;
        }

        public T Data { get; private set; }
    }
}
