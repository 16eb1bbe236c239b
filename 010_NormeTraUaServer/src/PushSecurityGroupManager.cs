/*
 * Holds PubSub security keys that are pushed into this server, with one key set for each absolute
 * security group id. AddSecurityGroup registers a group, Push replaces that group's keys and
 * completes its start task, and RemoveAllExcept drops groups that are no longer referenced. A
 * group's StartAsync returns a task that finishes on the first push, while Pause cancels a
 * still-pending start and sets up a fresh one. Key lookups read the array and cached key that Push
 * publishes without taking the lock; only the task completion source is guarded.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    internal class PushSecurityGroupManager
    {
        /// <summary>
        /// Try to get the security group by the security group id.
        /// </summary>
        internal bool TryGetSecurityGroup(AbsoluteSecurityGroupId securityGroupId, out IPubSubSecurityGroup securityGroup)
        {
            // Returns the inner SecurityGroup through its interface; an unknown id yields null and
            // false.
            if (m_groups.TryGetValue(securityGroupId, out SecurityGroup group))
            {
                securityGroup = group;
                return true;
            }

            securityGroup = null;
            return false;
        }

        /// <summary>
        /// Adds a new security group for the security group id.
        /// </summary>
        internal IPubSubSecurityGroup AddSecurityGroup(AbsoluteSecurityGroupId securityGroupId)
        {
            // An existing group with the same id is replaced by a new, empty one, so its earlier
            // keys and pending start task can no longer be reached from the dictionary.
            var securityGroup = new SecurityGroup();
            m_groups[securityGroupId] = securityGroup;
            return securityGroup;
        }

        /// <summary>
        /// Pushes new security keys for this security group.
        /// </summary>
        internal StatusCode Push(
            AbsoluteSecurityGroupId securityGroupId,
            string securityPolicyUri,
            uint currentTokenId,
            byte[] currentKey,
            byte[][] futureKeys,
            double timeToNextKey,
            double keyLifetime)
        {
            // Millisecond durations from the push are converted to TimeSpan. An unknown id returns
            // BadNotFound without creating a group, and an unsupported policy URI makes group.Push
            // throw instead of returning a status.
            if (m_groups.TryGetValue(securityGroupId, out SecurityGroup group))
            {
                TimeSpan timeSpanTimeToNextKey = TimeSpan.FromMilliseconds(timeToNextKey);
                TimeSpan timeSpanKeyLifetime = TimeSpan.FromMilliseconds(keyLifetime);
                group.Push(
                    securityPolicyUri,
                    currentTokenId,
                    currentKey,
                    futureKeys,
                    timeSpanTimeToNextKey,
                    timeSpanKeyLifetime);

                return StatusCodes.Good;
            }

            return StatusCodes.BadNotFound;
        }

        /// <summary>
        /// Removes all security groups that are not used by a pushed target.
        /// </summary>
        internal void RemoveAllExcept(ISet<AbsoluteSecurityGroupId> usedSecurityGroups)
        {
            // Removal happens in a second pass because a Dictionary cannot be changed while its
            // Keys are being enumerated.
            var unusedSecurityGroups = new List<AbsoluteSecurityGroupId>();
            foreach (AbsoluteSecurityGroupId securityGroupId in m_groups.Keys)
            {
                if (!usedSecurityGroups.Contains(securityGroupId))
                {
                    unusedSecurityGroups.Add(securityGroupId);
                }
            }

            foreach (AbsoluteSecurityGroupId securityGroupId in unusedSecurityGroups)
            {
                m_groups.Remove(securityGroupId);
            }
        }

        private readonly Dictionary<AbsoluteSecurityGroupId, SecurityGroup> m_groups = [];

        /// <summary>
        /// Key state for one group: m_keys holds up to two earlier keys, then the current key, then
        /// the future keys in token order, and m_currentKey caches the last key that
        /// GetGoodSecurityKey found valid.
        /// </summary>
        private class SecurityGroup : IPubSubSecurityGroup
        {
            public SecurityGroup()
            {
                // Starts with an uncompleted source, so StartAsync waits until the first Push.
                m_tcs = new TaskCompletionSource<bool>();
            }

            /// <summary>
            /// Starts the security group cache.
            /// The returned task completes when security keys have been pushed.
            /// </summary>
            public Task StartAsync()
            {
                // The lock ensures the task comes from the same source that Pause may swap out.
                lock (m_lock)
                {
                    return m_tcs.Task;
                }
            }

            /// <summary>
            /// Pauses the security group cache.
            /// A pending start is cancelled unless keys have already been pushed.
            /// </summary>
            public void Pause()
            {
                TaskCompletionSource<bool> tcs;
                lock (m_lock)
                {
                    // Once keys have been pushed, the completed task is kept, so later StartAsync
                    // calls return at once.
                    if (m_tcs.Task.Status == TaskStatus.RanToCompletion)
                    {
                        return;
                    }

                    // The old source is swapped for a new one under the lock and cancelled outside
                    // it, so continuations of the cancelled task don't run while the lock is held.
                    // A later StartAsync waits on the new source.
                    tcs = m_tcs;
                    m_tcs = new TaskCompletionSource<bool>();
                }

                tcs.TrySetCanceled();
            }

            /// <see cref="IPubSubSecurityGroup.GetGoodSecurityKey"/>.
            public PubSubSecurityKey GetGoodSecurityKey()
            {
                // The cached key is reused until its ValidTo passes; after that, the first key in
                // m_keys whose window covers now is cached and returned. With keys valid 10:00 to
                // 11:00 and 11:00 to 12:00, at 11:30 the first key is skipped and the second
                // becomes current.
                PubSubSecurityKey key = m_currentKey;
                DateTime now = DateTime.UtcNow;
                if (key is not null && key.ValidTo >= now)
                {
                    return key;
                }

                PubSubSecurityKey[] keys = m_keys;
                if (keys is not null)
                {
                    foreach (PubSubSecurityKey securityKey in keys)
                    {
                        if (securityKey.ValidTo >= now && securityKey.ValidFrom <= now)
                        {
                            m_currentKey = securityKey;
                            return securityKey;
                        }
                    }
                }

                // No good keys found. They might be not yet fetched or outdated.
                return null;
            }

            /// <see cref="IPubSubSecurityGroup.GetSecurityKey"/>.
            public PubSubSecurityKey GetSecurityKey(uint securityTokenId)
            {
                // The good key is tried first as the common case; failing that, any stored key
                // with the requested token id is returned, whatever its validity window.
                PubSubSecurityKey goodKey = GetGoodSecurityKey();
                if (goodKey is not null && goodKey.SecurityTokenId == securityTokenId)
                {
                    return goodKey;
                }

                PubSubSecurityKey[] keys = m_keys;
                if (keys is not null)
                {
                    foreach (PubSubSecurityKey securityKey in keys)
                    {
                        if (securityKey.SecurityTokenId == securityTokenId)
                        {
                            return securityKey;
                        }
                    }
                }

                // The key has been expired or not fetched yet.
                return null;
            }

            /// <see cref="IPubSubSecurityGroup.RefetchKeys"/>.
            public void RefetchKeys()
            {
                // The keys are pull via IPubSubConfigurationOperations.PullSecurityKeys.
                // This server implementation does not call PullSecurityKeys.
                // It implements the PushTarget to accept push security keys.
            }

            /// <summary>
            /// Rebuilds the whole key list from the pushed data. If currentTokenId is already in
            /// the old list, up to two keys just before it are carried over and no unplanned
            /// exchange date is set. Otherwise every old key is dropped and the current key is
            /// marked with an unplanned exchange at now.
            /// </summary>
            internal void Push(
                string securityPolicyUri,
                uint currentTokenId,
                byte[] currentKey,
                byte[][] futureKeys,
                TimeSpan timeToNextKey,
                TimeSpan keyLifetime)
            {
                var keys = new List<PubSubSecurityKey>();
                KeyGenerator buildKey = CreateGenerator(securityPolicyUri);

                PubSubSecurityKey[] oldKeys = m_keys;
                DateTime now = DateTime.UtcNow;
                int oldIndex = GetIndexOfTokenId(oldKeys, currentTokenId);
                DateTime? unplannedKeyExchangeDate;

                if (oldIndex < 0)
                {
                    unplannedKeyExchangeDate = now;
                }
                else
                {
                    unplannedKeyExchangeDate = null;
                    // Math.Max keeps the start at zero when fewer than two keys come before the
                    // match: with oldIndex 1 only key 0 is kept, and with oldIndex 4 keys 2 and 3
                    // are kept.
                    for (int i = Math.Max(0, oldIndex - 2); i < oldIndex; i++)
                    {
                        PubSubSecurityKey oldKey = oldKeys[i];
                        keys.Add(oldKey);
                    }
                }

                // The current key ends timeToNextKey from now and starts keyLifetime before that
                // end. With timeToNextKey 20 s and keyLifetime 60 s, its window runs from now
                // minus 40 s to now plus 20 s.
                DateTime validTo = now + timeToNextKey;
                DateTime validFrom = validTo - keyLifetime;

                PubSubSecurityKey currentSecurityKey = buildKey(
                    currentTokenId,
                    validFrom,
                    validTo,
                    unplannedKeyExchangeDate,
                    currentKey);
                keys.Add(currentSecurityKey);

                if (futureKeys is not null)
                {
                    // Future keys follow back to back, each lasting keyLifetime and taking the
                    // next token id. With currentTokenId 7, lifetime L and two future keys, ids 8
                    // and 9 cover validTo to validTo+L and validTo+L to validTo+2L.
                    uint futureTokenId = currentTokenId;

                    for (int i = 0; i < futureKeys.Length; i++)
                    {
                        validFrom = validTo;
                        validTo = validFrom + keyLifetime;
                        futureTokenId++;

                        PubSubSecurityKey futureSecurityKey = buildKey(
                            futureTokenId,
                            validFrom,
                            validTo,
                            null,
                            futureKeys[i]);
                        keys.Add(futureSecurityKey);
                    }
                }

                // The new array is published in one assignment and the cache is cleared, so the
                // next lookup picks whichever key in the new set is valid at that moment.
                m_keys = keys.ToArray();
                m_currentKey = null;

                lock (m_lock)
                {
                    // TrySetResult completes a pending start; on a source that is already
                    // completed it does nothing, so repeated pushes don't fail here.
                    m_tcs.TrySetResult(false);
                }
            }

            /// <summary>
            /// Linear search that returns the first position of the token id, or -1 for a null
            /// array or no match.
            /// </summary>
            private static int GetIndexOfTokenId(PubSubSecurityKey[] keys, uint tokenId)
            {
                if (keys is not null)
                {
                    for (int i = 0; i < keys.Length; i++)
                    {
                        if (keys[i].SecurityTokenId == tokenId)
                        {
                            return i;
                        }
                    }
                }

                return -1;
            }

            /// <summary>
            /// Chooses the key class from the policy URI. Only the AES-128 CTR and AES-256 CTR
            /// PubSub policies are accepted; any other URI, null included, throws BadNotSupported
            /// before the stored keys are changed.
            /// </summary>
            private static KeyGenerator CreateGenerator(string securityPolicyUri)
            {
                switch (securityPolicyUri)
                {
                    case "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes128-CTR":
                    {
                        return (tokenId, validFrom, validTo, unplannedKeyExchangeDate, key) =>
                            new Aes128CtrSecurityKey(tokenId, validFrom, validTo, unplannedKeyExchangeDate, key);
                    }
                    case "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes256-CTR":
                    {
                        return (tokenId, validFrom, validTo, unplannedKeyExchangeDate, key) =>
                            new Aes256CtrSecurityKey(tokenId, validFrom, validTo, unplannedKeyExchangeDate, key);
                    }
                    default:
                    {
                        throw new StatusException(StatusCodes.BadNotSupported,
                            "The SecurityPolicy (" + securityPolicyUri + ") is not supported.");
                    }
                }
            }

            private delegate PubSubSecurityKey KeyGenerator(
                uint tokenId,
                DateTime validFrom,
                DateTime validTo,
                DateTime? unplannedKeyExchangeDate,
                byte[] keyData);

            /// <summary>
            /// Guards only m_tcs. m_keys and m_currentKey are replaced by whole-reference
            /// assignment, and the lookup methods read them into locals.
            /// </summary>
            private readonly object m_lock = new object();
            private TaskCompletionSource<bool> m_tcs;
            private PubSubSecurityKey m_currentKey;
            private PubSubSecurityKey[] m_keys;
        }
    }
}
