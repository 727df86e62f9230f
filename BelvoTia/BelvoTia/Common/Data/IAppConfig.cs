using System;

namespace BelvoTia.Common.Data
{
    /// <summary>
    /// Serves the counter app's registration and server endpoints.
    /// </summary>
    public interface IAppConfig
    {
        /// <summary>
        /// Unique reference for this Client App installation.
        /// </summary>
        [Obsolete("Remove when all clients app installs > version 1.9")]
        string AppId { get; }

        /// <summary>
        /// In AppConfig this is only the obsolete, never-set value; the live secret comes from
        /// decryption.
        /// </summary>
        string AuthSecret { get; }

        string SellaroUploadUrl { get; }

        /// <summary>
        /// Settings that the user can set via AppConfig.aspx.
        /// </summary>
        AppUserSettings UserSettings { get; }

        /// <summary>
        /// Assembly version of the currently running Client App.
        /// </summary>
        Version Version { get; }

        /// <summary>
        /// Full Address of the Sellaro Web Server to which Client App should connect.
        /// </summary>
        Uri ApiUrl { get; }


        /// <summary>
        /// Full Address of the Sellaro Web Server's  Client App Api endpoint to which the Client App should connect.
        /// This is the same as ApiUrl.
        /// </summary>
        Uri BelvoTiaApiUrl { get; }

        /// <summary>
        /// AppBlobId provided by header when communicating with the App Api.
        /// </summary>
        int AppBlobId { get; set; }

        /// <summary>
        /// Replaces any existing secret, so an app registered earlier must register again.
        /// </summary>
        void GenerateNewAuthSecret();
    }
}
