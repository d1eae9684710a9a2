/*
 * Extends WebClient so that every HTTP request created by one instance shares a single
 * CookieContainer, carrying cookies from responses into later requests.
 */
using System;
using System.Net;

namespace LanteLin
{
    public class CookieAwareWebClient : WebClient
    {
        private CookieContainer cookie = new CookieContainer();

        protected override WebRequest GetWebRequest(Uri address)
        {
            WebRequest request = base.GetWebRequest(address);
            if (request is HttpWebRequest)
            {
                (request as HttpWebRequest).CookieContainer = cookie;
            }
            return request;
        }
    }
}
