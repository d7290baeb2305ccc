/*
 * Extends WebClient so that each HTTP request it creates gets the options set on the client: a
 * certificate callback, a timeout, keep-alive turned off and a shared cookie container. The
 * options are read in GetWebRequest, so they apply only to requests started after they are set.
 */
using System;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;

namespace Finanzmanager.CustomTypes
{
    public class WebClient : System.Net.WebClient
    {
        CookieContainer _CookieContainer = null;

        public bool KeepAlive { get; set; } = true;

        public int Timeout { get; set; } = -1;

        public WebClient() { }

        public bool IgnoreInvalidCertificates
        {
            get;
            set;
        }

        public bool UseCookie
        {
            get;
            set;
        }

        /// <summary>
        /// Created on first use and then reused, so cookies from one response are sent with later
        /// requests by the same instance.
        /// </summary>
        CookieContainer CookieContainer
        {
            get
            {
                if (this._CookieContainer == null)
                    this._CookieContainer = new CookieContainer();

                return this._CookieContainer;
            }
        }

        protected internal bool AllowAllServerCertificates(object o, X509Certificate certificate, X509Chain chain, SslPolicyErrors policy)
        {
            // Returns true only when the SSL policy check reports no errors.
            return policy == SslPolicyErrors.None;
        }

        protected override WebRequest GetWebRequest(Uri address)
        {

            WebRequest lWebRequest = base.GetWebRequest(address);

            // Other request kinds are returned as the base created them.
            if (lWebRequest is HttpWebRequest)
            {

                //Bei SSL-Verbindungen
                if (this.IgnoreInvalidCertificates)
                    ((HttpWebRequest)lWebRequest).ServerCertificateValidationCallback = new RemoteCertificateValidationCallback(this.AllowAllServerCertificates);

                // The default of -1, or any value up to 0, leaves the request's own timeout
                // untouched.
                if (this.Timeout > 0)
                    ((HttpWebRequest)lWebRequest).Timeout = this.Timeout;

                //Bei wiederholten Zugriffen

                if (!this.KeepAlive)
                    ((HttpWebRequest)lWebRequest).KeepAlive = false;

                //Bei Sessionbasierten API-Zugriffen
                if (this.UseCookie)
                    ((HttpWebRequest)lWebRequest).CookieContainer = this.CookieContainer;

            }

            return lWebRequest;
        }
    }
}
