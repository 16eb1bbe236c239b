/*
 * Fetches PubSub security keys for one security group from remote key servers and hands them to
 * callers by token id. The provider only creates a SecurityGroup per request. Each group runs a
 * background state machine, started by StartAsync, that connects to one endpoint at a time, calls
 * GetSecurityKeys, stores the returned batch, waits half of the current key's lifetime and
 * repeats. Failures move through the endpoint list, with a pause after each full pass. Key lookups
 * read the arrays and cached key that the state machine replaces, and RefetchKeys or a new
 * StartAsync cuts the wait short or ends the current run.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Text;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    /// <summary>
    /// Hands out security groups that share one application instance and a credential provider,
    /// which may be null; it keeps no per-group state itself.
    /// </summary>
    public class RemoteSecurityGroupProvider : IPubSubSecurityGroupProvider
    {
        /// <summary>
        /// The profile uri for username password tokens.
        /// </summary>
        private const string UserNamePasswordProfileUri = "http://opcfoundation.org/UA-Profile/Security/UserToken/Client/UserNamePassword";

        private readonly ApplicationInstanceBase m_application;
        private readonly IKeyCredentialProvider m_keyCredentialProvider;

        public RemoteSecurityGroupProvider(ApplicationInstanceBase application, IKeyCredentialProvider keyCredentialProvider)
        {
            m_application = application;
            m_keyCredentialProvider = keyCredentialProvider;
        }

        /// <summary>
        /// Get the pub sub security group
        /// </summary>
        public IPubSubSecurityGroup GetSecurityGroup(EndpointDescription[] endpoints, string securityGroupId)
        {
            // Each call builds a new group with its own state machine and key store; nothing is
            // cached, so two calls for the same id fetch keys independently.
            return new SecurityGroup(m_application, m_keyCredentialProvider, endpoints, securityGroupId);
        }

        /// <summary>
        /// Key store and refresh loop for one security group. Lookups take no lock: they read
        /// m_keys, m_lastKeys and m_currentKey, which UpdateKeys replaces as whole references on
        /// the state machine's thread.
        /// </summary>
        private class SecurityGroup : IPubSubSecurityGroup
        {
            /// <summary>
            /// The time to wait after a service error before retrying with the next endpoint in the provided list.
            /// </summary>
            private static readonly TimeSpan ReconnectDelay = TimeSpan.FromSeconds(10);

            /// <summary>
            /// Creates a security key from the key data.
            /// </summary>
            private delegate PubSubSecurityKey KeyGenerator(
                uint tokenId,
                DateTime validFrom,
                DateTime validTo,
                DateTime? unplannedKeyExchangeDate,
                byte[] keyData);

            /// <summary>
            /// Guards m_state, m_cts and m_triggerToken, which StartAsync, RefetchKeys and the
            /// state machine touch from different threads.
            /// </summary>
            private readonly object m_lock = new object();
            private readonly ApplicationInstanceBase m_application;
            private readonly IKeyCredentialProvider m_credentialProvider;
            private readonly EndpointDescription[] m_endpoints;
            private readonly string m_securityGroupId;
            /// <summary>
            /// Last state the loop entered; written under the lock at the top of each iteration.
            /// </summary>
            private State m_state;
            /// <summary>
            /// Cancels the running state machine; StartAsync replaces it and cancels the old one,
            /// and Pause cancels it.
            /// </summary>
            private CancellationTokenSource m_cts;
            /// <summary>
            /// Cancelled by RefetchKeys to end the Wait state early; replaced after each successful
            /// fetch.
            /// </summary>
            private CancellationTokenSource m_triggerToken;
            /// <summary>
            /// Batch before the latest one, kept so GetSecurityKey can still resolve token ids from
            /// it.
            /// </summary>
            private PubSubSecurityKey[] m_lastKeys;
            private PubSubSecurityKey[] m_keys;
            /// <summary>
            /// Cached key returned by GetGoodSecurityKey until its ValidTo passes.
            /// </summary>
            private PubSubSecurityKey m_currentKey;

            /// <summary>
            /// Security policy Uri for the security keys
            /// </summary>
            public string SecurityPolicyUri { get; }

            public SecurityGroup(
                ApplicationInstanceBase application,
                IKeyCredentialProvider keyCredentialProvider,
                EndpointDescription[] endpoints,
                string securityGroupId)
            {
                m_application = application;
                m_credentialProvider = keyCredentialProvider;
                m_endpoints = endpoints;
                m_securityGroupId = securityGroupId;
                // The policy comes from the first endpoint, so endpoints must hold at least one
                // entry or indexing throws here.
                SecurityPolicyUri = endpoints[0].SecurityPolicyUri;
                // Empty arrays rather than null let key lookups run their loops and return null
                // before the first fetch.
                m_keys = Array.Empty<PubSubSecurityKey>();
                m_lastKeys = Array.Empty<PubSubSecurityKey>();
            }

            /// <inheritdoc/>
            public PubSubSecurityKey GetGoodSecurityKey()
            {
                // Copied to a local so the check and the return use one reference even if
                // UpdateKeys swaps the cache meanwhile. The cached key is kept while its ValidTo
                // has not passed; its ValidFrom is not checked.
                var currentKey = m_currentKey;
                var now = DateTime.UtcNow;

                if (currentKey != null && currentKey.ValidTo >= now)
                {
                    return currentKey;
                }

                // Otherwise the first key in the batch whose window contains now becomes the
                // cached key; null means no key covers now, as before the first fetch.
                foreach (var key in m_keys)
                {
                    if (key.ValidTo >= now
                        && key.ValidFrom <= now)
                    {
                        m_currentKey = key;
                        return key;
                    }
                }

                return null;
            }

            /// <inheritdoc/>
            public PubSubSecurityKey GetSecurityKey(uint securityTokenId)
            {
                // Search order is the good key, then the latest batch, then the previous batch, so
                // messages sent with a key from before the last refresh can still be resolved;
                // unknown ids give null.
                var goodKey = GetGoodSecurityKey();

                if (goodKey != null && goodKey.SecurityTokenId == securityTokenId)
                {
                    return goodKey;
                }

                foreach (var key in m_keys)
                {
                    if (key.SecurityTokenId == securityTokenId)
                    {
                        return key;
                    }
                }

                foreach (var key in m_lastKeys)
                {
                    if (key.SecurityTokenId == securityTokenId)
                    {
                        return key;
                    }
                }

                return null;
            }

            private void UpdateKeys(PubSubSecurityKey[] keys)
            {
                // Only one previous batch is kept; anything older is dropped. The first key is
                // made current because CallGetKeysAsync builds the batch so that its first key
                // ends timeToNextKey after the fetch.
                m_lastKeys = m_keys;
                m_keys = keys;
                m_currentKey = keys[0];
            }

            public Task StartAsync()
            {
                CancellationToken ct;
                CancellationTokenSource cts;

                // The new source is swapped in under the lock and the old one is cancelled outside
                // it, ending any earlier run when it next checks its token.
                lock (m_lock)
                {
                    cts = m_cts;
                    m_cts = new CancellationTokenSource();
                    ct = m_cts.Token;
                }

                cts?.Cancel();

                // The returned task completes with true after the first successful fetch or faults
                // with the first error; the loop itself keeps running on the thread pool.
                var tcs = new TaskCompletionSource<bool>();
                Task.Run(async () => await ConnectionStateMachine(tcs, ct).ConfigureAwait(false));

                return tcs.Task;
            }

            public void Pause()
            {
                // Cancels the current run; the state machine reports BadOutOfService when a
                // credential was in use and then stops.
                m_cts.Cancel();
            }

            /// <summary>
            /// Runs until its token is cancelled or the first connection fails. The normal cycle is
            /// Initial, GetKeys, Wait, Initial; on error it goes Failed, ReconnectDelay, Initial
            /// with the next endpoint. The catch blocks choose the state after an exception, so
            /// each case sets state only for its own success path.
            /// </summary>
            private async Task ConnectionStateMachine(TaskCompletionSource<bool> tcs, CancellationToken token)
            {
                var state = State.Initial;
                // Stays true until the first successful fetch; while true, any error faults the
                // task from StartAsync and ends the loop.
                var initialConnect = true;

                var endpointIndex = 0;
                // Id and URL of the credential and server used last, kept across iterations for
                // the status reports in the catch blocks.
                Guid id = Guid.Empty;
                string discoveryUrl = null;

                while (true)
                {
                    lock (m_lock)
                    {
                        m_state = state;
                    }

                    if (Trace.IncludeProgramFlow)
                    {
                        Trace.ProgramFlow($"   RemoteSecurityGroupProviderService.ConnectionStateMachine State={state}");
                    }

                    try
                    {
                        switch (state)
                        {
                            case State.Initial:
                                token.ThrowIfCancellationRequested();
                                state = State.GetKeys;
                                break;

                            case State.GetKeys:
                                {
                                    token.ThrowIfCancellationRequested();

                                    var endpoint = m_endpoints[endpointIndex];
                                    var applicationUri = endpoint.Server.ApplicationUri;
                                    // Only the first discovery URL of the endpoint's server is
                                    // used, both for the connection and for the credential lookup.
                                    discoveryUrl = endpoint.Server.DiscoveryUrls[0];

                                    UserIdentity userIdentiy;

                                    var credentialProvider = m_credentialProvider;

                                    // A credential is requested only when a provider exists and
                                    // the endpoint offers exactly one user token policy, of type
                                    // UserName; anything else connects anonymously and clears id
                                    // so that no status is reported.
                                    if (credentialProvider != null
                                        && endpoint.UserIdentityTokens?.Count == 1
                                        && endpoint.UserIdentityTokens[0].TokenType == UserTokenType.UserName)
                                    {
                                        var keyCredential = await credentialProvider.RequestKeyCredentialAsync(
                                                applicationUri,
                                                UserNamePasswordProfileUri,
                                                discoveryUrl,
                                                default)
                                            .ConfigureAwait(false);

                                        // A missing credential throws before the server is called;
                                        // the general catch then moves to Failed and the next
                                        // endpoint.
                                        if (keyCredential == null)
                                        {
                                            throw new StatusException(
                                                StatusCodes.BadNotFound,
                                                $"No credentials for {applicationUri} with Profile {UserNamePasswordProfileUri} and DiscoveryUrl {discoveryUrl}");
                                        }

                                        id = keyCredential.Id;

                                        // The secret bytes are decoded as UTF-8 to form the
                                        // password.
                                        userIdentiy = new UserIdentity
                                        {
                                            IdentityType = UserIdentityType.UserName,
                                            UserName = keyCredential.CredentialId,
                                            Password = Encoding.UTF8.GetString(keyCredential.CredentialSecret)
                                        };
                                    }
                                    else
                                    {
                                        id = Guid.Empty;

                                        userIdentiy = new UserIdentity
                                        {
                                            IdentityType = UserIdentityType.Anonymous
                                        };
                                    }

                                    try
                                    {
                                        // Token id of the key in use, or 0 when none is valid;
                                        // CallGetKeysAsync uses it only to detect skipped token
                                        // ids.
                                        var currentTokenId = GetGoodSecurityKey()?.SecurityTokenId ?? 0;
                                        var keys = await CallGetKeysAsync(m_application, discoveryUrl, userIdentiy, m_securityGroupId, currentTokenId)
                                            .ConfigureAwait(false);

                                        // clear out the password
                                        userIdentiy.Password = null;

                                        // Success is reported against the credential id; anonymous
                                        // attempts are not reported.
                                        if (id != Guid.Empty && credentialProvider != null)
                                        {
                                            credentialProvider.ReportServiceStatus(id, discoveryUrl, StatusCodes.Good);
                                        }

                                        // A new trigger source per fetch means a RefetchKeys call
                                        // made before this point does not end the next wait at
                                        // once.
                                        lock (m_lock)
                                        {
                                            m_triggerToken?.Dispose();
                                            m_triggerToken = new CancellationTokenSource();
                                        }

                                        UpdateKeys(keys);

                                        if (initialConnect)
                                        {
                                            initialConnect = false;
                                            tcs.TrySetResult(true);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        if (id != Guid.Empty && credentialProvider != null)
                                        {
                                            // A failure reports the server's status code when the
                                            // exception carries one and BadNoCommunication for
                                            // other exceptions; the rethrow then lets the outer
                                            // catch choose the next state.
                                            var statusCode = ex is StatusException statusException ?
                                                statusException.StatusCode
                                                : StatusCodes.BadNoCommunication;

                                            credentialProvider.ReportServiceStatus(id, discoveryUrl, statusCode);
                                        }

                                        throw;
                                    }

                                    state = State.Wait;
                                    break;
                                }

                            case State.Wait:
                                {
                                    // Half the current key's lifetime, or 10 seconds with no key;
                                    // the linked token lets either the run's cancellation or
                                    // RefetchKeys end the delay.
                                    var delay = GetTimeToWait();

                                    var triggered = m_triggerToken.Token;

                                    using (var cts = CancellationTokenSource.CreateLinkedTokenSource(token, triggered))
                                    {
                                        await Task.Delay(delay, cts.Token).ConfigureAwait(false);
                                    }

                                    // The same endpoint is used again, since endpointIndex moves
                                    // only after a failure.
                                    state = State.Initial;
                                    break;
                                }

                            case State.Failed:
                                state = State.ReconnectDelay;
                                break;

                            case State.ReconnectDelay:
                                // Example with three endpoints: a failure at index 2 wraps to 0
                                // and waits ReconnectDelay before retrying, while a failure at
                                // index 0 or 1 moves on at once.
                                endpointIndex++;
                                if (endpointIndex >= m_endpoints.Length)
                                {
                                    endpointIndex = 0;
                                }

                                // only extend the reconnect delay with a delay if all endpoints have had been attempted.
                                if (endpointIndex == 0)
                                {
                                    await Task.Delay(ReconnectDelay, token).ConfigureAwait(false);
                                }

                                state = State.Initial;
                                break;

                            case State.Disconnect:
                            case State.Finished:
                                return;

                            default:
                                return;
                        }
                    }
                    catch (OperationCanceledException oce) when (oce.CancellationToken == token)
                    {
                        // Only cancellation of the run's own token lands here; it reports
                        // BadOutOfService and sets Finished, which the next iteration turns into a
                        // return.
                        if (id != Guid.Empty && m_credentialProvider != null)
                        {
                            m_credentialProvider.ReportServiceStatus(
                                id,
                                discoveryUrl,
                                StatusCodes.BadOutOfService);
                        }

                        state = State.Finished;
                    }
                    catch (OperationCanceledException) when (state == State.Wait)
                    {
                        // A cancelled delay in Wait carries the linked token, not the run token,
                        // so it lands here and fetches at once. If the run token was the cause,
                        // GetKeys then throws on it and the first catch ends the run.
                        state = State.GetKeys;
                    }
                    catch (Exception ex)
                    {
                        Trace.Warning(ex, "in RemoteSecurityGroupProviderService.ConnectionStateMachine");

                        // Before the first success the error goes to the caller of StartAsync and
                        // the loop exits without retrying; later errors move to Failed and the
                        // endpoint rotation.
                        if (initialConnect)
                        {
                            tcs.TrySetException(ex);
                            break;
                        }

                        if (state == State.Finished)
                        {
                            break;
                        }

                        state = State.Failed;
                    }
                }
            }

            private TimeSpan GetTimeToWait()
            {
                var key = m_currentKey;

                if (key == null)
                {
                    return TimeSpan.FromSeconds(10);
                }

                // Example: a 60 second lifetime gives a 30 second wait, so keys are refetched
                // about twice per key period.
                return new TimeSpan(key.LifeTime.Ticks / 2);
            }

            private static async Task<PubSubSecurityKey[]> CallGetKeysAsync(
                ApplicationInstanceBase application,
                string discoveryUrl,
                UserIdentity userIdentity,
                string securityGroupId,
                uint startingTokenId)
            {
                // Each fetch opens its own session with automatic reconnect turned off and
                // extended diagnostics, so a failed call comes back as an exception rather than
                // being retried.
                var session = new Session(application)
                {
                    AutomaticReconnect = false,
                    UserIdentity = userIdentity,
                    DefaultRequestSettings =
                    {
                        DiagnosticsMasks = DiagnosticsMasks.ServiceSymbolicId
                            | DiagnosticsMasks.ServiceLocalizedText
                            | DiagnosticsMasks.ServiceAdditionalInfo
                            | DiagnosticsMasks.ServiceInnerStatusCode
                            | DiagnosticsMasks.OperationSymbolicId
                            | DiagnosticsMasks.OperationLocalizedText
                            | DiagnosticsMasks.OperationAdditionalInfo
                    }
                };

                using (session)
                {
                    // Connects to the discovery URL with the best available security and no retry;
                    // failures propagate to the state machine.
                    await session.ConnectAsync(
                        discoveryUrl,
                        SecuritySelection.BestAvailable,
                        null,
                        RetryInitialConnect.No,
                        null).ConfigureAwait(false);

                    try
                    {
                        // Requests five keys starting at token id 0; the value received as
                        // startingTokenId is passed on as currentTokenId. The finally block
                        // disconnects even when the call throws.
                        return await CallGetKeysAsync(session, securityGroupId, 0, 5, startingTokenId).ConfigureAwait(false);
                    }
                    finally
                    {
                        await session.DisconnectAsync().ConfigureAwait(false);
                    }
                }
            }

            private static async Task<PubSubSecurityKey[]> CallGetKeysAsync(
                Session session,
                string securityGroupId,
                uint startingTokenId,
                uint count,
                uint currentTokenId)
            {
                var inputArguments = new List<Variant>
                {
                    securityGroupId,
                    startingTokenId,
                    count
                };

                // Calls GetSecurityKeys on the PublishSubscribe object; a bad call result becomes
                // a StatusException whose code the state machine reports.
                var callResult = await session.CallAsync(
                    ObjectIds.PublishSubscribe,
                    MethodIds.PubSubKeyServiceType_GetSecurityKeys,
                    inputArguments,
                    null).ConfigureAwait(false);

                if (callResult.StatusCode.IsBad())
                {
                    throw new StatusException(callResult.StatusCode);
                }

                // The outputs are, in order: the policy URI, the first token id, the key data, the
                // milliseconds to the next key and the key lifetime in milliseconds.
                var securityPolicyUri = callResult.OutputArguments[0].ToString();
                var firstTokenId = callResult.OutputArguments[1].ToUInt32();
                var keyData = callResult.OutputArguments[2].ToByteStringArray();
                var timeToNextKey = callResult.OutputArguments[3].ToDouble();
                var keyLifetime = callResult.OutputArguments[4].ToDouble();

                // An unsupported policy throws BadNotSupported before any key is built.
                var generator = CreateGenerator(securityPolicyUri);

                var keys = new List<PubSubSecurityKey>();

                var now = DateTime.UtcNow;
                var delay = TimeSpan.FromMilliseconds(keyLifetime);
                // Windows are laid end to end. Example: timeToNextKey 30000 and keyLifetime 60000
                // at time T give the first key T-30s to T+30s, the second T+30s to T+90s and the
                // third T+90s to T+150s, with token ids firstTokenId, +1 and +2.
                var validTo = now + TimeSpan.FromMilliseconds(timeToNextKey);
                var validFrom = validTo - delay;
                var tokenId = firstTokenId;

                // An unplanned exchange is flagged when token ids were skipped. Example: a current
                // id of 7 with a first id of 8 or lower gives null, while 7 with 10 gives now. A
                // current id of 0 means no earlier key, so nothing is flagged.
                var unplannedKeyExchangeDate = currentTokenId == 0 || currentTokenId + 1 >= firstTokenId ?
                    (DateTime?)null :
                    now;

                foreach (var encryptingKey in keyData)
                {
                    // Only the first key carries the unplanned exchange date; later keys in the
                    // batch are planned successors.
                    if (tokenId == firstTokenId)
                    {
                        keys.Add(generator(tokenId, validFrom, validTo, unplannedKeyExchangeDate, encryptingKey));
                    }
                    else
                    {
                        keys.Add(generator(tokenId, validFrom, validTo, null, encryptingKey));
                    }

                    tokenId++;
                    validFrom = validTo;
                    validTo = validFrom + delay;
                }

                return keys.ToArray();
            }

            public void RefetchKeys()
            {
                // Cancelling the trigger ends a pending Wait so that keys are fetched at once;
                // before the first successful fetch the source is null and nothing happens.
                lock (m_lock)
                {
                    m_triggerToken?.Cancel();
                }
            }

            /// <summary>
            /// Gets an encrypting key generator.
            /// </summary>
            /// <param name="securityPolicyUri">The security policy URI.</param>
            /// <exception cref="StatusException">returns Bad_NotSupported if the security policy is not supported.</exception>
            /// <returns></returns>
            private static KeyGenerator CreateGenerator(string securityPolicyUri)
            {
                // Maps the policy URI to a key type; each case returns a delegate that passes all
                // five values to the matching constructor.
                switch (securityPolicyUri)
                {
                    case SecurityPolicies.PubSub_Aes128_CTR:
                    {
                        return (tokenId, validFrom, validTo, unplannedKeyExchangeDate, key) => new Aes128CtrSecurityKey(
                            tokenId,
                            validFrom,
                            validTo,
                            unplannedKeyExchangeDate,
                            key);
                    }

                    case SecurityPolicies.PubSub_Aes256_CTR:
                    {
                        return (tokenId, validFrom, validTo, unplannedKeyExchangeDate, key) => new Aes256CtrSecurityKey(
                            tokenId,
                            validFrom,
                            validTo,
                            unplannedKeyExchangeDate,
                            key);
                    }
                }

                throw new StatusException(
                      StatusCodes.BadNotSupported,
                      "The SecurityPolicy (" + securityPolicyUri + ") is not supported.");
            }

            /// <summary>
            /// Disconnect and Finished end the loop, as does any other value through the default
            /// case.
            /// </summary>
            private enum State
            {
                Initial,
                GetKeys,
                Wait,
                Disconnect,
                Finished,
                Failed,
                ReconnectDelay
            }
        }
    }
}
