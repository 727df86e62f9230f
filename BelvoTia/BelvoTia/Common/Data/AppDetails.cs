using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Text;
using Sellaro.Common.ChipAndPin;
using Sellaro.BelvoTia.ClientLibrary;
using Sellaro.Validation;

namespace BelvoTia.Common.Data
{
    [Serializable]
    public class AppDetails
    {
        /// <summary>
        /// The push label may not be longer than this.
        /// </summary>
        private const int MaxLengthForNetscalerLabel = 32;
        public const int OnlineGraceMilliseconds = 5000;
        /// <summary>
        /// In seconds, judging by how IsOnline uses it.
        /// </summary>
        private int _pingPeriod = 150;

        public AppDetails()
        {
            PollPeriodMilliseconds = 20000;
        }
        [Obsolete("Remove when all client app installs > version 1.9")]
        public string AppId { get; set; }

        public Version AppVersion { get; private set; }
        public string AuthSecret { get; set; }
        public string ChipAndPinName { get; set; }
        public ChipAndPinProvider? ChipAndPinProvider { get; set; }
        public string ContactIp { get; private set; }
        public int ContactPort { get; private set; }
        public string HostIp { get; private set; }
        public DateTime LastContactUtc { get; private set; }
        public string Name { get; set; }
        public int BlobId { get; set; }
        public string NamedEntity
        {
            get { return "BelvoTia"; }
        }

        public bool IsOnline
        {
            get
            {
                //From AppV2.0.0 up we use pollPeriod to work out whether the App thinks 
                //it's online. OnlineGrace is the amount of time
                //we give the App to check-in on the network after a poll.
                // LastContactUtc defaults to DateTime.MinValue, so an app never contacted is
                // always offline.
                double elapsedSeconds = DateTime.UtcNow.Subtract(LastContactUtc).TotalSeconds;
                int allowedSecondsSinceLastContact;
                // A null AppVersion compares below 2.0.0, so it takes the older path.
                if (AppVersion >= new Version("2.0.0"))
                {
                    // Integer division truncates: (20000 + 5000) / 1000 = 25 seconds.
                    allowedSecondsSinceLastContact = (PollPeriodMilliseconds + OnlineGraceMilliseconds)/1000;
                }
                else
                {
                    // A ping period of 150 allows 155 seconds; 0 falls back to 125.
                    allowedSecondsSinceLastContact = _pingPeriod == 0 ? 125 : _pingPeriod + 5;
                }
                return elapsedSeconds < allowedSecondsSinceLastContact;
            }
        }

        public List<Printer> Printers { get; set; }
        public List<Sellaro.Common.CashDrawer> CashDrawers { get; set; }
        [Obsolete("Remove this after everyone is on app v2+")]
        public int PingPeriod
        {
            get { return _pingPeriod; }
            set { _pingPeriod = value; }
        }

        [Range(2000, Int32.MaxValue)]
        public int PollPeriodMilliseconds { get; set; }

        public string NetscalerPushLabel(string clientName)
        {
            var sb = new StringBuilder("App");
            if (String.IsNullOrWhiteSpace(AppId))
            {
                sb.Append("-" + clientName + "-" + BlobId);
            }
            else
            {
                sb.Append(AppId);
            }
            //Netscaler Push Label has a max 32 character length - so md5 encode the resultant string.
            if (sb.Length > MaxLengthForNetscalerLabel)
            {
                var md5Provider = new MD5CryptoServiceProvider();
                // Base64 of an MD5 hash is 24 characters, within 32; '/', '+' and '=' become '-',
                // so different hashes can give the same label.
                sb = new StringBuilder(Convert.ToBase64String(md5Provider.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString())))
                                                .Replace('/', '-')
                                                .Replace('+', '-')
                                                .Replace('=', '-'));
            }
            return sb.ToString();
        }

        [OnDeserialized]
        private void EnsureCashDrawersListIsInitialised(StreamingContext sc)
        {
            // Objects stored before CashDrawers existed deserialize it as null; this makes it an
            // empty list.
            CashDrawers = CashDrawers ?? new List<Sellaro.Common.CashDrawer>();
        }


        [Obsolete]
        public void SetOffline()
        {

        }

        public ProblemBuilder Validate(ProblemBuilder builder)
        {
            // Only apps with a chip-and-pin provider need a name.
            return builder.Problem<NoName>(this, ChipAndPinProvider.HasValue && string.IsNullOrEmpty(Name));
        }

        /// <summary>
        /// Sets the current status of this Client App.
        /// Call this method whenever the App is in contact with the Service or the Sellaro Web Server.
        /// </summary>
        public void UpdateLastContact(string contactIp, int contactPort, string hostIp, Version appVersion)
        {
            ContactIp = contactIp;
            ContactPort = contactPort;
            HostIp = hostIp;
            // A null version keeps the last known one, so IsOnline does not fall back to the older
            // rule.
            if (appVersion != null)
            {
                AppVersion = appVersion;
            }
            LastContactUtc = DateTime.UtcNow;
        }

        public void CopyTo(AppDetails appDetails)
        {
            appDetails.AppId = AppId;
            appDetails.AppVersion = AppVersion;
            appDetails.AuthSecret = AuthSecret;
            appDetails.ChipAndPinName = ChipAndPinName;
            appDetails.ChipAndPinProvider = ChipAndPinProvider;
            appDetails.ContactIp = ContactIp;
            appDetails.ContactPort = ContactPort;
            appDetails.HostIp = HostIp;
            appDetails.LastContactUtc = LastContactUtc;
            appDetails.Name = Name;
            appDetails.BlobId = BlobId;
            appDetails.Printers = Printers;
            appDetails.CashDrawers = CashDrawers;
        }

        /// <summary>
        /// Get the value that we want to register the app to, in the network
        /// load balancer. 
        /// Gets a unique value for each App in a Sellaro Account.
        /// This value can never change for a given client App installation.
        /// This value is unique only within a given Sellaro account.
        /// </summary>
        public static string GetAppQueueName(int appId, string systemClientName)
        {
            if (String.IsNullOrWhiteSpace(systemClientName))
            {
                throw new Exception("We must always be in a client context");
            }
            // e.g. client "abc" with app 7 gives "APP:abc:7".
            return string.Format("APP:{0}:{1}", systemClientName, appId);
        }

        public TimeSpan GetPollTimeout(int pollCount)
        {
            // The first poll returns after 1 second; later polls wait the full period.
            return pollCount == 0 ? TimeSpan.FromSeconds(1) : TimeSpan.FromMilliseconds(PollPeriodMilliseconds);
        }

        /// <summary>
        /// Sets the default before field values are applied, so older data lacking the field still
        /// gets 20000 instead of 0.
        /// </summary>
        [OnDeserializing]
        public void OnDeserializing(StreamingContext sc)
        {
            PollPeriodMilliseconds = 20000;
        }

        public class NoName : ValidationProblem
        {
            public NoName()
                : base(Resources.NoName)
            {
            }
        }
    }
}
