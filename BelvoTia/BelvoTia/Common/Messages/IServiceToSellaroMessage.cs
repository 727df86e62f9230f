using System;

namespace BelvoTia.Common.Messages
{
    public interface IServiceToSellaroMessage
    {
        [Obsolete("Use AppBlobId. Remove this when all client app installs > version 1.9")]
        string AppId { get; set; }

        /// <summary>
        /// The Secret with which we can identify (and authenticate) the App.
        /// </summary>
        string AuthSecret { get; set; }

        /// <summary>
        /// Kept only for older apps; V2 sends it in headers.
        /// </summary>
        [Obsolete("AppV2 uses a header for this.")]
        int AppBlobId { get; set; }

        [Obsolete("AppV2 uses a header for this.")]
        Version AppVersion { get; set; }

        /// <summary>
        /// Dispatches to the Visit overload for the concrete message type.
        /// </summary>
        void Accept(IServiceToSellaroMessageVisitor visitor);
    }
}
