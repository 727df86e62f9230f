/*
 * Holds one app installation's settings. The server URLs are built from application config
 * settings, with {clientname} replaced by ClientName and a scheme check that throws unless the
 * result is https. The auth secret is stored only in encrypted form, using DPAPI with CurrentUser
 * scope. GenerateNewAuthSecret fills EncryptedSecret, which makes IsRegistered true, and
 * GetAuthSecret reverses the encryption. Because of the CurrentUser scope, decryption works only
 * under the same user account that encrypted the secret.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace BelvoTia.Common.Data
{
    [Serializable]
    public sealed class AppConfig : IAppConfig
    {
        private string _appId;
        /// <summary>
        /// Null means no ids were set; the getter turns that into an empty array, so readers never
        /// see null.
        /// </summary>
        private int[] _guiSessionIds;

        public AppConfig()
        {
            UserSettings = new AppUserSettings();
        }

        public string EncryptedSecret { get; set; }
        public string ClientName { get; set; }

        public IEnumerable<int> GuiSessionIds
        {
            get { return _guiSessionIds ?? new int[0]; }
            // ToArray takes a snapshot, so later changes to the caller's collection have no effect
            // on the stored ids.
            set { _guiSessionIds = value == null ? null : value.ToArray(); }
        }

        public bool IsRegistered
        {
            // Registration is judged only by whether an encrypted secret is present; its value is
            // not checked.
            get { return !string.IsNullOrWhiteSpace(EncryptedSecret); }
        }


        public string PathToGuiBinary
        {
            get { return AppSettings.Get("PathToGuiExe"); }
        }

        public Uri InstallerUrl
        {
            get
            {
                // NameValueCollection.Get returns null for a missing key, so Replace then throws
                // NullReferenceException; a null ClientName simply removes the {clientname} token.
                string result = AppSettings.Get("SellaroUpdateUrl").Replace("{clientname}", ClientName);
                // The check is case-sensitive, so a value starting with "HTTPS:" is rejected.
                if (!result.StartsWith("https:"))
                {
                    throw new Exception("sellaroUpdateUrl must start with https:");
                }
                return new Uri(result);
            }
        }

        private static NameValueCollection AppSettings
        {
            get { return ConfigurationManager.AppSettings; }
        }

        public string AppId
        {
            get { return _appId; }
        }

        [Obsolete("Used in AppV1, no longer necessary. Kept to avoid deserialization problems in old apps.")]
        public string AuthSecret { get; private set; }

        public string SellaroUploadUrl
        {
            get
            {
                string result = AppSettings.Get("SellaroUploadUrl").Replace("{clientname}", ClientName);
                if (!result.StartsWith("https:"))
                {
                    throw new Exception("sellaroUploadUrl must start with https:");
                }
                return result;
            }
        }

        /// <summary>
        /// Settings that the user can set via AppConfig.aspx.
        /// </summary>
        public AppUserSettings UserSettings { get; set; }

        public Version Version
        {
            // This is the version of the process's entry assembly, not of the assembly that
            // declares this class.
            get { return Assembly.GetEntryAssembly().GetName().Version; }
        }

        public Uri ApiUrl
        {
            get
            {
                // A relative or malformed value makes the Uri constructor throw before the scheme
                // check; Uri.Scheme is lower-case, so an upper-case scheme passes here, unlike the
                // StartsWith checks above.
                var result = new Uri(AppSettings.Get("SellaroApiUrl").Replace("{clientname}", ClientName));
                if (result.Scheme != "https")
                {
                    throw new Exception("result.Scheme must be https");
                }
                return result;
            }
        }

        public Uri BelvoTiaApiUrl
        {
            // Same value as ApiUrl, including its https check.
            get { return ApiUrl; }
        }

        public int AppBlobId { get; set; }

        public void GenerateNewAuthSecret()
        {
            // 32 random bytes (256 bits) become a 44-character base64 string.
            byte[] secretBytes = new byte[32];
            string authSecret;
            using (var rngCsp = new RNGCryptoServiceProvider())
            {
                rngCsp.GetBytes(secretBytes);
            }
            authSecret = Convert.ToBase64String(secretBytes);
            // Only the protected form is kept, so the plain secret exists only inside this method.
            EncryptedSecret = Encrypt(authSecret, DataProtectionScope.CurrentUser);
        }

        public string GetAuthSecret()
        {
            // Requires IsRegistered; a null EncryptedSecret makes Convert.FromBase64String throw
            // ArgumentNullException.
            return Decrypt(EncryptedSecret, DataProtectionScope.CurrentUser);
        }

        private static string Encrypt(
            string str,
            DataProtectionScope scope = DataProtectionScope.CurrentUser)
        {
            // The string is encoded as UTF-16 (Encoding.Unicode), so Decrypt must decode with the
            // same encoding; with null entropy, the scope alone controls who can unprotect it.
            return
                Convert.ToBase64String(
                    ProtectedData.Protect(Encoding.Unicode.GetBytes(str),
                                          null,
                                          scope));
        }

        private static string Decrypt(
            string str,
            DataProtectionScope scope = DataProtectionScope.CurrentUser)
        {
            // Throws CryptographicException if the data was protected under a different user or
            // has been altered.
            byte[] dataAsUnprotectedBytes = ProtectedData.Unprotect(Convert.FromBase64String(str),
                                                                    null,
                                                                    scope);
            return Encoding.Unicode.GetString(dataAsUnprotectedBytes);
        }
    }
}
