using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// A user-specific notification for a user containing a sender, message and topic
    /// </summary>
    /// <seealso cref="IPersonalPublishingConnector"/>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface INotificationMessage
        {
        #region Properties

        /// <summary>
        /// Gets the Sender of the notification message
        /// </summary>
        string Sender { get; }

        /// <summary>
        /// Gets the content contained in the notification message
        /// </summary>
        string MessageContent { get; }

        /// <summary>
        /// Gets the unique identity of the notification
        /// </summary>
        string id { get; }

        /// <summary>
        /// Gets the unique identity of the user
        /// </summary>
        string UserId { get; }

        /// <summary>
        /// Gets the time in which the notification message was created
        /// </summary>
        /// <example>
        /// Local time
        /// </example>
        string CreatedDate { get; }

        /// <summary>
        /// Gets the time in which the notification message was read
        /// </summary>
        /// <example>
        /// Local time
        /// </example>
        string ReadDate { get; }

        /// <summary>
        /// Gets the unique identity of the topic
        /// </summary>
        string TopicId { get; }

        /// <summary>
        /// Gets the unique application id.
        /// </summary>
        string ApplicationId { get; }

        /// <summary>
        /// Gets a flag indicating whether the notification has been read or not
        /// </summary>
        /// <remarks>
        /// True if it has been read,
        /// False otherwise
        /// </remarks>
        string IsRead { get; }

        /// <summary>
        /// Gets the message subject or title
        /// </summary>
        string Subject { get; }

        /// <summary>
        /// Gets the notification topic name
        /// </summary>
        string TopicName { get; }

        /// <summary>
        /// Gets the message unique identity
        /// </summary>
        string MessageId { get; }

        /// <summary>
        /// Gets the webpage url of the notification
        /// </summary>
        string Url { get; } 
        #endregion Properties
        }
    }
