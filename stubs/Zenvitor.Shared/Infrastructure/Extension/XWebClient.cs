// Stand-in for the maker's Zenvitor.Infrastructure.Extension.XWebClient: a WebClient that sends the
// User-Agent it is given with each request.
using System;
using System.Net;

namespace Zenvitor.Infrastructure.Extension
{
    public class XWebClient : WebClient
    {
        public string UserAgent { get; set; }

        protected override WebRequest GetWebRequest(Uri address)
        {
            var request = base.GetWebRequest(address);
            var http = request as HttpWebRequest;
            if (http != null && !string.IsNullOrEmpty(UserAgent))
                http.UserAgent = UserAgent;
            return request;
        }
    }
}
