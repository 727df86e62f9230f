/*
 * Exercises the BelvoTia client types against fixed inputs: Money arithmetic, parsing and
 * formatting under a pinned culture, AppConfig URL building and auth-secret storage,
 * AppV2ApiMessageReader replies from a local SellaroAppApiServer, and AppDetails online state,
 * push labels and validation. Tests that change thread or process state (the current culture,
 * XDG_CONFIG_HOME, a temp folder) restore it in finally blocks, so later tests see the original
 * values. Poll and Recorder together turn one HTTP poll into an ordered list of message labels.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using BelvoTia.Common;
using BelvoTia.Common.Data;
using BelvoTia.Common.Messages;
using Sellaro.BelvoTia.ClientLibrary.Data.TypeMapping;
using Sellaro.Common.ChipAndPin;
using Sellaro.Validation;
using SellaroAppApi;
using Xunit;

namespace Sellaro.Tests
{
    public class BelvoTiaTests
    {
        [Fact]
        public void MoneyCalculatesParsesAndFormatsInTheThreadsCulture()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            // Pinning en-GB fixes the pound sign and the dot as decimal separator that every
            // string below expects.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-GB");
            try
            {
                var price = Money.Parse("£12.50");
                Assert.Equal((Money)13.75m, price + (Money)1.25m);
                Assert.Equal((Money)(-12.5m), -price);
                // 12.50 / 3 does not divide exactly, so the decimal result stops at decimal's
                // precision with the last digit rounded up to 7.
                Assert.Equal(4.1666666666666666666666666667m, (decimal)(price / 3));
                // 0.125 lies exactly halfway and becomes 0.13, so midpoints round away from zero
                // rather than to the even 0.12.
                Assert.Equal((Money)0.13m, Money.Round((Money)0.125m, 2));
                // Tiny values are hundredths: 250 becomes 2.50, and the parsed "12.5p" below
                // becomes 0.125.
                Assert.Equal((Money)2.5m, Money.FromTinyValue(250));
                Assert.Equal((Money)0.125m, Money.ParseTinyValueString("12.5p"));
                Money parsed;
                Assert.False(Money.TryParse("ten", out parsed));
                // A failed TryParse still sets the out value, to Money.Zero.
                Assert.Equal(Money.Zero, parsed);
                Assert.Equal("£12.50", price.ToStringWithCurrencySymbol());
                Assert.Equal("12.50", price.ToStringWithoutCurrencySymbol());
                Assert.Equal("99 p", ((Money)0.99m).ToTinyValueString());
                // A whole tiny value prints without decimals (0.99 as "99 p"), while a fractional
                // one gets two places (0.125 as "12.50 p").
                Assert.Equal("12.50 p", ((Money)0.125m).ToTinyValueString());
                Assert.Equal("£2.5M", ((Money)2500000m).ToCompactString());
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void AppConfigBuildsHttpsUrlsForItsClientAndKeepsItsAuthSecret()
        {
            // Sellaro.Tests.dll.config holds the URLs; Mono keeps the DPAPI key under XDG_CONFIG_HOME.
            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "bt-" + Guid.NewGuid().ToString("N"))).FullName;
            // The previous value, possibly null, is kept so the finally block can restore it; the
            // fresh folder keeps this test's key apart from any existing one.
            var configHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder);
            try
            {
                var config = new AppConfig { ClientName = "acme" };
                // Both URLs take the client name as the first label of the host.
                Assert.Equal(new Uri("https://acme.sellaro.test/appapi/"), config.ApiUrl);
                Assert.Equal("https://acme.sellaro.test/upload/", config.SellaroUploadUrl);
                // InstallerUrl reads its base URL from the config file and throws when that value
                // is not https; the test expects exactly that message.
                Assert.Equal("sellaroUpdateUrl must start with https:", Assert.Throws<Exception>(() => config.InstallerUrl).Message);

                // An AppConfig counts as registered only once it holds a secret.
                Assert.False(config.IsRegistered);
                config.GenerateNewAuthSecret();
                Assert.True(config.IsRegistered);
                var secret = config.GetAuthSecret();
                // The secret is base64 of 32 bytes, and the stored encrypted form must not contain
                // it as plain text.
                Assert.Equal(32, Convert.FromBase64String(secret).Length);
                Assert.DoesNotContain(secret, config.EncryptedSecret);
                // A second instance given only the encrypted form recovers the same secret, so
                // nothing but that form has to move between instances.
                Assert.Equal(secret, new AppConfig { EncryptedSecret = config.EncryptedSecret }.GetAuthSecret());
            }
            finally
            {
                Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome);
                Directory.Delete(folder, true);
            }
        }

        /// <summary>
        /// Visitor that appends a fixed label per message kind, so a poll's result can be compared
        /// as an ordered list of strings.
        /// </summary>
        private class Recorder : ISellaroToAppMessageVisitor
        {
            public readonly List<string> Seen = new List<string>();
            public void Visit(ChipAndPinRequestMessage message) { Seen.Add("chip and pin"); }
            public void Visit(PrintMessage message) { Seen.Add("print"); }
            public void Visit(InstallUpdateMessage message) { Seen.Add("install update"); }
            public void Visit(RequestLogsMessage message) { Seen.Add("request logs"); }
            public void Visit(CashDrawerMessage message) { Seen.Add("cash drawer"); }
            public void Visit(PingMessage message) { Seen.Add("ping"); }
        }

        /// <summary>
        /// Sends one GET carrying the app blob id header to the test server and returns the labels
        /// of the reply's messages, in the order the reader yields them.
        /// </summary>
        private static List<string> Poll(SellaroAppApiServer api, int appBlobId)
        {
            var request = (HttpWebRequest)WebRequest.Create(api.Url);
            // No proxy, so the request goes straight to the local server rather than through any
            // system-configured proxy.
            request.Proxy = null;
            request.Headers[AppV2ApiHeader.AppBlobId] = appBlobId.ToString();
            using (var reader = new AppV2ApiMessageReader((HttpWebResponse)request.GetResponse(), new TypesWithModifiedAssemblyNameService()))
            {
                var recorder = new Recorder();
                foreach (var message in reader.Messages)
                {
                    message.Accept(recorder);
                }
                return recorder.Seen;
            }
        }

        [Fact]
        public void AppV2ApiMessageReaderReadsNoContentJsonAndMultipartReplies()
        {
            using (var api = new SellaroAppApiServer())
            {
                api.Start();
                Assert.Empty(Poll(api, 7));

                // Messages queue per blob id: one for 7 and three for 8, so both a single-message
                // reply and a multi-message reply are read.
                api.Queue(7, new PingMessage());
                api.Queue(8, new PrintMessage());
                api.Queue(8, new CashDrawerMessage());
                api.Queue(8, new InstallUpdateMessage());
                Assert.Equal(new[] { "ping" }, Poll(api, 7));
                Assert.Equal(new[] { "print", "cash drawer", "install update" }, Poll(api, 8));
                // A poll drains that blob's queue, so polling again returns nothing.
                Assert.Empty(Poll(api, 8));
            }
        }

        [Fact]
        public void AppDetailsTellsOnlineFromItsLastPollAndNeedsANameForChipAndPin()
        {
            var app = new AppDetails { BlobId = 12, ChipAndPinProvider = default(ChipAndPinProvider) };
            // An app is offline until UpdateLastContact records a contact.
            Assert.False(app.IsOnline);
            app.UpdateLastContact("10.1.1.5", 5000, "10.1.1.1", new Version(2, 1));
            Assert.True(app.IsOnline);
            // The label joins "App", the client name and the blob id; with a 40-character client
            // name it is cut to 24 characters.
            Assert.Equal("App-acme-12", app.NetscalerPushLabel("acme"));
            Assert.Equal(24, app.NetscalerPushLabel(new string('c', 40)).Length);

            // With no name set, validation reports exactly one NoName problem, and that problem
            // points at this app object.
            var problem = Assert.Single(app.Validate(new ProblemBuilder()).GetProblems());
            Assert.IsType<AppDetails.NoName>(problem);
            Assert.Equal("No Name", problem.SummaryText);
            Assert.Same(app, problem.Object);
            app.Name = "Front till";
            Assert.False(app.Validate(new ProblemBuilder()).AnyProblems());
        }
    }
}
