using System;
using System.Globalization;
using System.IdentityModel.Tokens;
using System.Net.Http;
using System.Runtime.InteropServices;
using Bentley.Cloud.ThickClient.Util;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Common interface supported by Cloud Service Connectors
    /// </summary>
    /// <example>PersonalPublishingConnector, ProjectShareConnector, ProjectSpaceConnector</example>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICloudServiceConnector : IDisposable
        {
        /// <summary>
        /// Gets the Bentley client UserAgent associated with the cloud service connector
        /// </summary>
        ClientUserAgent UserAgent { get; }

        /// <summary>
        /// Gets the culture information associated with the cloud service connector
        /// </summary>
        CultureInfo UICulture { get; }
        #region Events

        /// <summary>
        /// Cloud Notification Event: Informs user of interesting events that they may wish to know
        /// </summary>
        event EventHandler<CloudNotificationEventArgs> CloudNotificationEvent; 

        #endregion Events

        #region Methods

        /// <summary>
        /// Sends a notification to the user
        /// </summary>
        /// <param name="title">Title of the notification</param>
        /// <param name="message">Content of the notification</param>
        void SendNotificationMessage(string title, string message);

        /// <summary>
        /// Gets httpclient for the associated cloud service
        /// </summary>
        /// <returns>HttpClient</returns>
        HttpClient GetClient();

        /// <summary>
        /// Gets httpclient for the cloud service which replies to a certain relying party.
        /// </summary>
        /// <seealso cref="GetClient()"/>
        /// <param name="relyingParty">Relying Party</param>
        /// <returns>A client that accesses the cloud service</returns>
        HttpClient GetClient(string relyingParty);

        /// <summary>
        /// Gets httpclient for the associated cloud service
        /// </summary>
        /// <param name="token">The security token to be used for getting the associated client</param>
        /// <returns>A client that accesses the cloud service</returns>
        HttpClient GetClient(SecurityToken token);

        /// <summary>
        /// Gets a security token for the requested relying party
        /// </summary>
        /// <param name="bootstrapToken">The security token to be used for getting the new relyingparty token</param>
        /// <param name="relyingPartyUrl">relying party url</param>
        /// <returns>A secure token for the relying party</returns>
        SecurityToken GetAlternateRelyingPartyToken(SecurityToken bootstrapToken, string relyingPartyUrl);

        /// <summary>
        /// Gets the service relying party for the specified url
        /// </summary>
        /// <param name="url">The url of the service</param>
        /// <returns>The relying party of the service</returns>
        string ICloudServiceConnectorGetServiceRelyingPartyFromUrl(string url);

        #endregion Methods

        }
    }
