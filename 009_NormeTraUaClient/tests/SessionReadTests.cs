/*
 * Tests the client Session against LoopbackTestServer instances, each on its own port so
 * registrations do not collide. They cover the NodeId text round trip, reading values with
 * conversions and a bad status, a failed connect when no server is registered, user-name
 * credentials over an unsecured endpoint being refused unless the InsecureCredentials handler
 * allows them, and the watchdog noticing a lost server and recreating the session once it returns.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using Xunit;

namespace NormeTra.UaClient.Tests
{
    public class SessionReadTests
    {
        /// <summary>
        /// Each call builds and starts its own in-memory client application, then binds an
        /// unconnected Session to it.
        /// </summary>
        private static Session NewSession()
        {
            var application = new ApplicationInstanceBase();
            application.SetApplicationSettings(new ConfigurationInMemory { ApplicationName = "Engine", ApplicationUri = "urn:test:engine", ProductName = "Engine", ApplicationType = ApplicationType.Client });
            application.Start();
            return new Session(application);
        }

        private static Session Connect(string url)
        {
            var session = NewSession();
            session.Connect(url, SecuritySelection.None);
            return session;
        }

        [Fact]
        public void NodeIdFromItsStringReadsTheSameNodeAndTheValueConvertsToWhatTheEngineReads()
        {
            var server = new LoopbackTestServer("opc.tcp://localhost:48401");
            var level = new NodeId("Tank.Level", 1);
            // An Int16 of 42 with Good status, used to check that the declared type survives the
            // read.
            server.Values[level] = new DataValue(new Variant((short)42), StatusCodes.Good, DateTime.UtcNow, DateTime.UtcNow);
            // A string under numeric id 7, used to check text-to-number conversion.
            server.Values[new NodeId(7u, 1)] = new DataValue(new Variant("12.5"));

            // The engine keeps item ids as text ("ns=1;s=Tank.Level") and parses them back.
            string text = level.ToString();
            Assert.Equal("ns=1;s=Tank.Level", text);
            var parsed = NodeId.Parse(text);
            Assert.Equal(level, parsed);
            // Checks the == operator as well as Equals.
            Assert.True(parsed == level);
            Assert.Equal(new NodeId(7u, 1), NodeId.Parse(new NodeId(7u, 1).ToString()));

            using (var session = Connect("opc.tcp://127.0.0.1:48401"))
            {
                Assert.Equal(ServerConnectionStatus.Connected, session.ConnectionStatus);
                // Index 1 comes from the namespace array the test server returns.
                Assert.Equal(1, session.NamespaceUris.GetIndex("urn:test:plant"));

                // Three items in one request: the string id, the numeric id parsed from text, and
                // an id the server does not hold.
                var results = ServiceClient.Read(session, new List<ReadValueId>
                {
                    new ReadValueId { NodeId = parsed, AttributeId = Attributes.Value },
                    new ReadValueId { NodeId = NodeId.Parse("ns=1;i=7"), AttributeId = Attributes.Value },
                    new ReadValueId { NodeId = NodeId.Parse("ns=1;s=Missing"), AttributeId = Attributes.Value }
                }, 0, TimestampsToReturn.Both, new RequestSettings { OperationTimeout = 10000 });

                Assert.True(StatusCode.IsGood(results[0].StatusCode));
                // The value keeps its Int16 type but converts to int 42, double 42.0 and text
                // "42".
                Assert.Equal(BuiltInType.Int16, results[0].WrappedValue.DataType);
                Assert.Equal(42, results[0].WrappedValue.ToInt32());
                Assert.Equal(42.0, results[0].WrappedValue.ToDouble());
                Assert.Equal("42", results[0].WrappedValue.ToString());
                // The string "12.5" converts to the double 12.5.
                Assert.Equal(12.5, results[1].WrappedValue.ToDouble());
                Assert.True(StatusCode.IsBad(results[2].StatusCode));
                Assert.Equal("BadNodeIdUnknown", results[2].StatusCode.ToString());
                // The missing node carries no value, so conversion throws rather than yielding a
                // default.
                Assert.Throws<InvalidCastException>(() => results[2].WrappedValue.ToInt32());

                session.Disconnect();
                Assert.Equal(ServerConnectionStatus.Disconnected, session.ConnectionStatus);
            }
        }

        [Fact]
        public void ConnectToAnUrlNoServerAnswersFailsWithACommunicationError()
        {
            // The application is not started and nothing is registered on port 48499.
            var application = new ApplicationInstanceBase();
            application.SetApplicationSettings(new ConfigurationInMemory { ApplicationName = "Engine", ApplicationUri = "urn:test:engine", ProductName = "Engine" });
            var session = new Session(application);
            var e = Assert.Throws<StatusException>(() => session.Connect("opc.tcp://localhost:48499", SecuritySelection.None));
            Assert.Equal(StatusCodes.BadCommunicationError, e.StatusCode.Code);
            // A failed connect leaves the status at Disconnected.
            Assert.Equal(ServerConnectionStatus.Disconnected, session.ConnectionStatus);
        }
    
        [Fact]
        public void AUserNameGoesOutUnencryptedOnlyWhenTheInsecureCredentialsHandlerAllowsIt()
        {
            var server = new LoopbackTestServer("opc.tcp://localhost:48402");

            var refused = NewSession();
            refused.UserIdentity = new UserIdentity("operator", "secret");
            // With no InsecureCredentials handler, a user name over security mode None is refused
            // before activation.
            var e = Assert.Throws<StatusException>(() => refused.Connect("opc.tcp://localhost:48402", SecuritySelection.None));
            Assert.Equal(StatusCodes.BadSecurityModeInsufficient, e.StatusCode.Code);
            // Null shows the credentials never reached the server.
            Assert.Null(server.LastIdentity);

            var allowed = NewSession();
            allowed.UserIdentity = new UserIdentity("operator", "secret");
            allowed.InsecureCredentials += (sender, args) => args.AllowInsecureCredentials = true;
            allowed.Connect("opc.tcp://localhost:48402", SecuritySelection.None);
            // The password arrives as UTF-8 bytes of the plain text.
            var token = Assert.IsType<UserNameIdentityToken>(server.LastIdentity);
            Assert.Equal("operator", token.UserName);
            Assert.Equal("secret", System.Text.Encoding.UTF8.GetString(token.Password));
            allowed.Disconnect();
        }
    
        [Fact]
        public void WhenTheServerGoesAwayTheWatchdogReportsItAndTheSessionIsRecreatedWhenItReturns()
        {
            const string url = "opc.tcp://localhost:48403";
            new LoopbackTestServer(url);
            var statuses = new List<ServerConnectionStatus>();
            var session = NewSession();
            // Cycles of 100 ms let the state changes happen well inside the 5 second waits below.
            session.WatchdogCycleTime = 100;
            session.ReconnectDelay = 100;
            session.ConnectionStatusUpdate += (sender, e) => { lock (statuses) statuses.Add(e.Status); };
            session.Connect(url, SecuritySelection.None);

            // The session stays open while its server becomes unreachable.
            LoopbackTransport.Unregister(url);
            Assert.True(SpinWait.SpinUntil(() => session.ConnectionStatus == ServerConnectionStatus.ConnectionErrorClientReconnect, 5000));
            // The new instance has an empty token set and holds the value 5 that the read below
            // expects.
            var server = new LoopbackTestServer(url);
            server.Values[new NodeId(1u, 1)] = new DataValue(new Variant(5));
            Assert.True(SpinWait.SpinUntil(() => session.ConnectionStatus == ServerConnectionStatus.SessionAutomaticallyRecreated, 5000));
            Assert.Equal(5, session.Read(new List<ReadValueId> { new ReadValueId { NodeId = new NodeId(1u, 1) } })[0].WrappedValue.ToInt32());
            // The watchdog timeout warning must come between Connected and the reconnect error.
            lock (statuses) Assert.Equal(new[] { ServerConnectionStatus.Connected, ServerConnectionStatus.ConnectionWarningWatchdogTimeout,
                ServerConnectionStatus.ConnectionErrorClientReconnect, ServerConnectionStatus.SessionAutomaticallyRecreated }, statuses);
            session.Disconnect();
        }
    }
}
