namespace Bentley.Discovery {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.ServiceModel;
    using System.Xml;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class DiscoverySoapClient : System.ServiceModel.ClientBase<DiscoverySoap>, DiscoverySoap {

        public DiscoverySoapClient() {
        }

        public DiscoverySoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        public DiscoverySoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }

        public DiscoverySoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }

        public DiscoverySoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        public System.Xml.XmlElement GetRegions()
        {
            return base.Channel.GetRegions();
        }

        /// <summary>
        /// Returns a url based on the name and a region code.
        /// </summary>
        /// <param name="urlName">The urlName is in the form of ApplicationName.Setting</param>
        /// <param name="region">The region is a region code from the list of regions.</param>
        /// <returns>Returns a string, empty if the service could not be reached or an exception was encountered.</returns>
        public string GetUrl(string urlName, int region)
        {
            string returnedURL = "";
            try
            {
                returnedURL = base.Channel.GetUrl(urlName, region);
            }
            catch (System.IO.FileNotFoundException)
            {
            }
            catch (System.Exception)
            {
            }

            return returnedURL;
        }
    }
}
