using System;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Description;
using System.Collections.Generic;
using System.Net.Cache;
using System.Xml;

namespace Bentley.Discovery
{
    /// <summary>
    /// Client for the discovery web service. Dispose does nothing, and each call builds a new SOAP
    /// client that is never closed.
    /// </summary>
    public class BUDDIClient : IDisposable
    {
        private const string DEFAULT_BUDDI_DISCOVERY_URL = "http://service-directory.example/discovery.asmx";
        /// <summary>
        /// The url to the web service including path to the .asmx page.
        /// </summary>
        public string BUDDIDiscoveryUrl
        {
            get { return _buddiUrl; }
            set { _buddiUrl = value; }
        }
        private string _buddiUrl;

        /// <summary>
        /// This is a property that can be set to enable use of a proxy in accessing the url's.  Username and Password must be 
        /// known exactly for this to work.  If Proxy is null (default) then no proxy will be used.
        /// </summary>
        public WebProxy Proxy
        {
            get { return _proxy; }
            set
            {
                _proxy = value;
            }
        }
        private WebProxy _proxy = null;

        /// <summary>
        /// Constructor for a BUDDI client.  The default URL of the BUDDI discovery web service will be used.
        /// </summary>
        public BUDDIClient()
        {
            this.BUDDIDiscoveryUrl = DEFAULT_BUDDI_DISCOVERY_URL;
        }

        /// <summary>
        /// Constructor for a BUDDI client.
        /// </summary>
        /// <param name="budddDiscoveryUrl">this is the url to the BUDDI discovery web service.  If available, it should include the "https" scheme.</param>
        public BUDDIClient(string budddDiscoveryUrl)
        {
            this.BUDDIDiscoveryUrl = budddDiscoveryUrl;
        }

        /// <summary>
        /// Retrieves a URL from BUDDI
        /// </summary>
        /// <param name="urlName">This parameter should be in the form of "Project.Setting"</param>
        /// <returns>Returns a url formatted as requested from the BUDDI service.  If a match can not be found, then a null is returned.</returns>
        public string GetUrl(string urlName)
        {
            // Region code 1 is used when the caller gives none.
            return this.GetUrl(urlName, 1);
        }

        /// <summary>
        /// Retrieves a URL from BUDDI
        /// </summary>
        /// <param name="urlName">This parameter should be in the form of "Project.Setting"</param>
        /// <param name="regionCode">This is the region code to get the URL with.  If a match can not be found, then a null is returned.</param>
        /// <returns></returns>
        public string GetUrl(string urlName, int regionCode)
        {
            DiscoverySoapClient c = GetDiscoverySoapClient();
            try
            {
                // The SOAP client already turns any service exception into an empty string, so a
                // failed lookup can return "" rather than null.
                string url = c.GetUrl(urlName, regionCode);
                return url;
            }
            catch (Exception)
            {
            }
            // Reached when building the client or the call throws, so callers must check for null.
            return null;
        }

        /// <summary>
        /// Returns the currently supported set of regions that are available from teh BUDDI service.
        /// </summary>
        /// <returns></returns>
        public List<BUDDIRegion> GetRegions()
        {
            DiscoverySoapClient c = GetDiscoverySoapClient();
            try
            {
                XmlElement el = c.GetRegions();
                if(el != null)
                {
                    List<BUDDIRegion> list = new List<BUDDIRegion>();
                    // A new instance is created on every pass, so each list entry keeps the values
                    // of its own element.
                    foreach(XmlElement item in el)
                    {
                        BUDDIRegion rg = new BUDDIRegion();
                        // An item without a "name" or "id" attribute, or with a non-numeric id,
                        // throws here and the whole method returns null.
                        rg.DisplayName = item.Attributes["name"].Value;
                        rg.Id = Convert.ToInt32(item.Attributes["id"].Value);
                        list.Add(rg);
                    }
                    return list;
                }
            }
            catch (Exception)
            {
            }
            // Null means the service returned no element or something failed; an empty list comes
            // back when the element has no children.
            return null;
        }

        private DiscoverySoapClient GetDiscoverySoapClient()
        {
            try
            {
            BasicHttpBinding b = new BasicHttpBinding();
            // Raised from the binding default so that large replies such as the region list are
            // not rejected.
            b.MaxReceivedMessageSize = 50000000;
            if(this.Proxy != null)
            {
                // Only the proxy address is copied to the binding; the proxy's own bypass settings
                // play no part here.
                b.UseDefaultWebProxy = false;
                b.ProxyAddress = this.Proxy.Address;
            }

            // A null or malformed URL throws here, and the outer catch makes this method return
            // null.
            Uri u = new Uri(this.BUDDIDiscoveryUrl);
            if(u.Scheme == Uri.UriSchemeHttps)
            {
                // An https address needs transport security, or the binding cannot talk to that
                // endpoint.
                b.Security.Mode = BasicHttpSecurityMode.Transport;
            }
            else if(this.Proxy != null && !this.Proxy.UseDefaultCredentials)
            {
                // A plain http address needs credential-only mode so the proxy receives credentials.
                b.Security.Mode = BasicHttpSecurityMode.TransportCredentialOnly;
            }
            if(this.Proxy != null && !this.Proxy.UseDefaultCredentials)
            {
                b.Security.Transport.ProxyCredentialType = HttpProxyCredentialType.Basic;
            }
            EndpointAddress e = new EndpointAddress(u);
            DiscoverySoapClient dc = new DiscoverySoapClient(b, e);

            // proxy default credential handling
            if(this.Proxy == null || this.Proxy.UseDefaultCredentials)
            {
                // Without a proxy, or with a proxy using default credentials, no user name or
                // password is set.
                return dc;
            }

            //dont want to mangle existing credentials so check if they already exist.
            ClientCredentials credentials = (dc.ClientCredentials == null) ? new ClientCredentials() : dc.ClientCredentials;
            // Basic credentials for the service URL are read from the proxy's credential store; if
            // none are stored, the null result throws and null is returned.
            credentials.UserName.UserName = this.Proxy.Credentials.GetCredential(u, "basic").UserName;
            credentials.UserName.Password = this.Proxy.Credentials.GetCredential(u, "basic").Password;
            return dc;
            }catch(Exception) { }
            return null;
        }

        public void Dispose()
        {
            
        }
    }
}
