/*
 * Runs an IpcMessengerServer and an IpcMessengerClient on one uniquely named hub, exchanges one
 * message each way, then disposes the client and checks that the server notices. Event handlers
 * push into BlockingCollections, and the test waits on those with timeouts instead of assuming
 * when events fire.
 */
using System;
using System.Collections.Concurrent;
using System.Threading;
using log4net;
using Sellaro.IPC;
using Sellaro.IPC.Messages;
using Xunit;

namespace Sellaro.Tests
{
    // Named shared memory is not shared between processes under Mono, so server and client run in
    // this one process.
    public class IpcTests
    {
        [Serializable]
        public class TextMessage : IpcMessage
        {
            public string Text;
        }

        [Fact]
        public void ServerAndClientExchangeMessagesAndTheServerSeesTheClientGo()
        {
            // A fresh GUID in the hub name keeps this run apart from any other hub of the same
            // name.
            var hub = "sellarotest" + Guid.NewGuid().ToString("N");
            var log = LogManager.GetLogger(typeof(IpcTests));
            var atServer = new BlockingCollection<IpcMessage>();
            var atClient = new BlockingCollection<IpcMessage>();
            var lost = new BlockingCollection<string>();

            using (var server = new IpcMessengerServer("service", hub, log))
            {
                server.MessageReceived += (sender, e) => atServer.Add(e.Message);
                server.ConnectionLost += (sender, e) => lost.Add(e.ClientName);
                server.Start();
                var client = new IpcMessengerClient("till1", hub, "service", log);
                client.MessageReceived += (sender, e) => atClient.Add(e.Message);
                client.Start();

                // Sends start only after the client reports connected and the server counts one
                // endpoint; the wait gives up after ten seconds.
                Assert.True(SpinWait.SpinUntil(() => client.Connected && server.EndpointCount == 1, 10000));
                client.Send(new TextMessage { Text = "hello" });
                server.SendTo("till1", new TextMessage { Text = "welcome" });

                IpcMessage message;
                Assert.True(atServer.TryTake(out message, 5000));
                Assert.Equal("hello", ((TextMessage)message).Text);
                // From is filled with the sender's name: the client's "till1" here and the
                // server's "service" below.
                Assert.Equal("till1", message.From);
                Assert.True(atClient.TryTake(out message, 5000));
                Assert.Equal("welcome", ((TextMessage)message).Text);
                Assert.Equal("service", message.From);

                // The client is disposed by hand while the server still runs, so the lost
                // connection can be observed.
                client.Dispose();
                string gone;
                Assert.True(lost.TryTake(out gone, 5000));
                Assert.Equal("till1", gone);
                Assert.Equal(0, server.EndpointCount);
            }
        }
    }
}
