/*
 * Keeps a rolling set of PubSub security keys for one security group, built from a
 * SecurityGroupDataType configuration and reachable through OPC UA method calls. The internal
 * constructor creates one key and starts a background loop. The loop rotates the array every half
 * key lifetime, or sooner when Update signals new settings. Rotation drops past keys beyond the
 * configured count and appends future ones. ForceKeyRotation and InvalidateKeys replace the array
 * through the same compare-and-swap pattern, so a writer that loses the race retries from the
 * newer array. Readers use GetGoodSecurityKey, which caches the current key, and GetSecurityKey,
 * which looks up a token id. Dispose stops the loop.
 */
#region Using Directives
using NormeTra.UaBase;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
#endregion

namespace NormeTra.UaServer
{
    #region SecurityGroupModel Class
    /// <summary>
    /// The model class for the SecurityGroupType.
    /// </summary>
    [UaTypeDefinitionAttribute(NodeId=15471, NamespaceUri="http://opcfoundation.org/UA/")] 
    [UaAutoNodeVersionAttribute]
    public class SecurityGroupModel : BaseObjectModel, ISecurityGroupMethods, IPubSubSecurityGroup, IDisposable, IMethodDispatcher
    {
        /// <summary>
        /// Builds key objects for the configured security policy; it is chosen once in the internal
        /// constructor and used by every generation path.
        /// </summary>
        private readonly KeyGenerator m_keyGenerator;
        /// <summary>
        /// Cancelled by Dispose to end the background rotation loop; null for instances built
        /// through the public constructors.
        /// </summary>
        private readonly CancellationTokenSource m_cts;
        /// <summary>
        /// Starts at zero, so the loop's timed wait ends early only after Update releases it; each
        /// Release lets one wait return at once.
        /// </summary>
        private readonly SemaphoreSlim m_paramsChanged = new SemaphoreSlim(0);
        /// <summary>
        /// Cache of the key last found valid by GetGoodSecurityKey; ForceKeyRotation clears it and
        /// InvalidateKeys sets it to the first fresh key.
        /// </summary>
        private PubSubSecurityKey m_currentKey;
        /// <summary>
        /// Keys ordered by validity, past ones first; never changed in place, only replaced as a
        /// whole array through Interlocked.CompareExchange, so readers see one complete set.
        /// </summary>
        private PubSubSecurityKey[] m_keys;
        /// <summary>
        /// Snapshot of the rotation settings, replaced as a whole object by Update so the loop
        /// never reads a mix of old and new values.
        /// </summary>
        private KeyGenerationParams m_keyParams;
        private double m_KeyLifetime;
        private uint m_MaxFutureKeyCount;
        private uint m_MaxPastKeyCount;
        private string m_SecurityGroupId;
        private string m_SecurityPolicyUri;
        [UaInstanceDeclarationAttribute(AttributeId=Attributes.NodeId, IsAttribute=true)]
        public NodeId NodeId { get; set; }

        public string Name { get; }

        public string[] SecurityGroupFolder { get; }

        /// <summary>
        /// Builds a new list on each read: the folder entries, then the group name. Folder a, b and
        /// name g give a, b, g.
        /// </summary>
        public IEnumerable<string> FullPath
        {
            get
            {
                var path = this.SecurityGroupFolder?.ToList() ?? new List<string>();
                path.Add(this.Name);
                return path;
            }
        }

        public KeyValuePair[] GroupProperties
        {
            get;
            private set;
        }

        public RolePermissionType[] RolePermissions { get; private set; }

        
        /// <summary>
        /// Returns the live array reference, so callers see whichever set was stored when they read
        /// it.
        /// </summary>
        public PubSubSecurityKey[] Keys => this.m_keys;

        /// <summary>
        /// Throws a StatusException from CreateGenerator, before any setting is stored, if the
        /// policy URI is not one of the two supported CTR policies.
        /// </summary>
        internal SecurityGroupModel(SecurityGroupDataType configuration)
            : this()
        {
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }

            this.m_keyGenerator = CreateGenerator(configuration.SecurityPolicyUri);
            this.m_cts = new CancellationTokenSource();

            this.SecurityGroupFolder = configuration.SecurityGroupFolder?.ToArray() ?? Array.Empty<string>();
            this.Name = configuration.Name;
            this.SecurityGroupId = configuration.SecurityGroupId;
            this.SecurityPolicyUri = configuration.SecurityPolicyUri;
            this.GroupProperties = configuration.GroupProperties?.ToArray();
            this.KeyLifetime = configuration.KeyLifetime;
            this.MaxFutureKeyCount = configuration.MaxFutureKeyCount;
            this.MaxPastKeyCount = configuration.MaxPastKeyCount;
            this.RolePermissions = configuration.RolePermissions?.ToArray();

            // KeyLifetime is in milliseconds, so 60000 becomes a one-minute lifetime.
            this.m_keyParams = new KeyGenerationParams
            {
                MaxFutureKeyCount = this.MaxFutureKeyCount,
                MaxPastKeyCount = this.MaxPastKeyCount,
                Lifetime = TimeSpan.FromMilliseconds(this.KeyLifetime),
            };
            var now = DateTime.UtcNow;
            // Creates a single key with token id 1, valid from now for one lifetime; RotateKeys
            // needs a non-empty array because it reads the last element.
            this.m_keys = new PubSubSecurityKey[]
            {
                this.m_keyGenerator(1, now, now + this.m_keyParams.Lifetime)
            };

            // Nothing awaits this task; the loop catches and traces its own exceptions.
            Task.Run(() => this.RunGeneratorLoop());
        }

        /// <summary>
        /// Runs until the token is cancelled: it rotates the keys, then sleeps half a lifetime or
        /// until Update signals. With a 60-second lifetime the array is refreshed about every 30
        /// seconds.
        /// </summary>
        private async Task RunGeneratorLoop()
        {
            var ct = this.m_cts.Token;
            try
            {
                while (!ct.IsCancellationRequested)
                {
                    KeyGenerationParams keyParams;
                    while (true)
                    {
                        // Reads the array and the parameters fresh on each attempt, so a retry
                        // works from whatever another writer just stored.
                        var oldKeys = this.m_keys;
                        keyParams = this.m_keyParams;
                        var newKeys = RotateKeys(this.m_keyGenerator, oldKeys, keyParams);
                        // Stores the result only if m_keys was not replaced in the meantime;
                        // otherwise ForceKeyRotation or InvalidateKeys got there first, and the
                        // rotation is recomputed from their array instead of overwriting it.
                        if (Interlocked.CompareExchange(ref this.m_keys, newKeys, oldKeys) == oldKeys)
                        {
                            break;
                        }
                    }

                    // The result of the wait is ignored: a timeout and a Release both lead to
                    // another rotation. Cancellation throws OperationCanceledException, which ends
                    // the loop quietly.
                    await this.m_paramsChanged.WaitAsync(TimeSpan.FromTicks(keyParams.Lifetime.Ticks / 2), ct).ConfigureAwait(false);
                }
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception e) when (!(e is OperationCanceledException))
            {
                // Any other failure is traced and ends the loop, after which keys are no longer
                // rotated in the background.
                TraceBase<TraceServerModuleInfo>.Error(e, "Unhandled exception in RunGeneratorLoop");
            }
        }

        /// <summary>
        /// Runs RotateKeys on the thread pool with the same arguments and result.
        /// </summary>
        private static Task<PubSubSecurityKey[]> RotateKeysAsync(
            KeyGenerator keyGenerator,
            PubSubSecurityKey[] oldKeys,
            KeyGenerationParams keyParams)
        {
            return Task.Run(() => RotateKeys(keyGenerator, oldKeys, keyParams));
        }

        /// <summary>
        /// Returns a new array and leaves oldKeys untouched; that is what lets callers retry their
        /// compare-and-swap. oldKeys must not be empty, since Last throws on an empty sequence.
        /// </summary>
        private static PubSubSecurityKey[] RotateKeys(
            KeyGenerator keyGenerator,
            PubSubSecurityKey[] oldKeys,
            KeyGenerationParams keyParams)
        {
            // Calculate necessary changes to keys
            var newKeys = new List<PubSubSecurityKey>();
            var pastKeyCount = keyParams.MaxPastKeyCount;
            var futureKeyCount = keyParams.MaxFutureKeyCount;
            var keyLifetime = keyParams.Lifetime;
            var now = DateTime.UtcNow;

            // Finds the first key whose inclusive window covers now; if none does, currentIdx ends
            // at oldKeys.Length and every key counts as past.
            var currentIdx = 0;
            for (; currentIdx < oldKeys.Length; currentIdx++)
            {
                var key = oldKeys[currentIdx];
                if (now >= key.ValidFrom && now <= key.ValidTo)
                {
                    break;
                }
            }

            var lastUsedIdx = currentIdx;
            // Keys before the current one are past keys and those after it are future keys. The
            // subtractions below mix int and uint, so they run in long, and Math.Max clamps
            // negative results to zero.
            var existingPastCount = lastUsedIdx;
            var existingFutureCount = Math.Max(oldKeys.Length - lastUsedIdx - 1, 0);
            // newPastCount is how many of the oldest keys to drop, and newFutureCount is how many
            // keys to append. Take past 1, future 2 and keys 1 to 4 with key 3 current: there are
            // 2 past keys and 1 future key, so key 1 is dropped and one key is added, giving 2, 3,
            // 4, 5.
            var newPastCount = (int)Math.Max(0L, existingPastCount - pastKeyCount);
            var newFutureCount = (int)Math.Max(0L, futureKeyCount - existingFutureCount);

            var lastKey = oldKeys.Last();
            // notBefore is the span that the keys about to be appended would cover.
            var notBefore = TimeSpan.FromTicks(newFutureCount * keyLifetime.Ticks);

            // If even the appended keys would have ended before now, the set is too stale to
            // extend. A fresh run of future count plus one keys is built from now instead; its
            // first key is marked unplanned and takes the token id one above the last key's.
            if (lastKey.ValidTo + notBefore < now)
            {
                newKeys = GenerateKeys(keyGenerator, lastKey.SecurityTokenId, futureKeyCount + 1, now, keyLifetime);
            }
            else
            {
                // Keep the usable keys
                for (currentIdx = newPastCount; currentIdx < oldKeys.Length; currentIdx++)
                {
                    newKeys.Add(oldKeys[currentIdx]);
                }

                // New keys follow the last key back to back, each one lifetime long and each with
                // the next token id.
                var validFrom = lastKey.ValidTo;
                var validTo = validFrom + keyLifetime;
                var tokenId = lastKey.SecurityTokenId;
                for (currentIdx = 0; currentIdx < newFutureCount; currentIdx++)
                {
                    tokenId++;

                    newKeys.Add(keyGenerator(tokenId, validFrom, validTo));
                    validFrom = validTo;
                    validTo = validFrom + keyLifetime;
                }
            }

            return newKeys.ToArray();
        }

        /// <summary>
        /// Forces a rotation of the keys of the security group.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <returns>The StatusCode for the operation.</returns>
        public StatusCode ForceKeyRotation(RequestContext context, SecurityGroupModel model)
        {
            // Acts on this instance; context and model are not read.
            return this.ForceKeyRotation();
        }

        /// <summary>
        /// Moves the key timeline so the current key ends now, then rotates, so the next key takes
        /// over at once. If no key covers now, all keys are regenerated instead.
        /// </summary>
        private StatusCode ForceKeyRotation()
        {
            var timeshiftPeriod = TimeSpan.FromMilliseconds(this.KeyLifetime);

            // Reset current key to latest key.
            while (true)
            {
                // Same compare-and-swap retry as the background loop, so a concurrent rotation is
                // not lost.
                var oldKeys = this.m_keys;
                var keyParams = Volatile.Read(ref this.m_keyParams);
                var shiftedKeys = TimeshiftKeys(this.m_keyGenerator, oldKeys, keyParams);
                // No key covers now, so there is nothing to shift; InvalidateKeys does its own
                // swap and the call reports Good.
                if (shiftedKeys == null)
                {
                    this.InvalidateKeys();
                    return StatusCodes.Good;
                }
                // Rotation then trims past keys and tops up future ones around the shifted
                // timeline.
                var newKeys = RotateKeys(this.m_keyGenerator, shiftedKeys, keyParams);
                if (Interlocked.CompareExchange(ref this.m_keys, newKeys, oldKeys) == oldKeys)
                {
                    break;
                }
            }

            // Clears the cache after a successful swap. The cached object still has its unshifted
            // ValidTo and would otherwise be returned until that time.
            Volatile.Write(ref this.m_currentKey, null);

            return StatusCodes.Good;
        }

        /// <summary>
        /// Returns null when no key covers now. Otherwise returns copies of all keys with the same
        /// token ids and key data, every window moved by the same amount.
        /// </summary>
        private static PubSubSecurityKey[] TimeshiftKeys(
            KeyGenerator keyGenerator,
            PubSubSecurityKey[] keys,
            KeyGenerationParams keyParams)
        {
            var now = DateTime.UtcNow;
            // Find current key and shift keys to be ended with that key.
            PubSubSecurityKey currentKey = null;
            foreach (var key in keys)
            {
                if (key.ValidTo >= now && key.ValidFrom <= now)
                {
                    currentKey = key;
                    break;
                }
            }

            if (currentKey == null)
            {
                // No current key - drop all keys and regenerate.
                return null;
            }

            // shift is zero or negative, so windows move earlier. With a one-minute lifetime, a
            // current key running from t to t+60s and now at t+20s, shift is -40s. The current key
            // becomes t-40s to t+20s and the next key starts at t+20s; as soon as the clock moves
            // past that instant, the next key is the one covering now.
            var shift = now - currentKey.ValidTo;
            // The copies carry no unplanned exchange date, even when the originals had one.
            return keys
                   .Select(k => keyGenerator(k.SecurityTokenId, k.ValidFrom + shift, k.ValidTo + shift, null, k.KeyData))
                   .ToArray();
        }

        /// <summary>
        /// Invalidates all keys of the security group and generates new ones.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="model">The model.</param>
        /// <returns>The StatusCode for the operation.</returns>
        public StatusCode InvalidateKeys(RequestContext context, SecurityGroupModel model)
        {
            // Acts on this instance; context and model are not read.
            return this.InvalidateKeys();
        }

        /// <summary>
        /// Replaces the whole array with MaxFutureKeyCount plus one fresh keys starting now, using
        /// the current properties rather than m_keyParams.
        /// </summary>
        private StatusCode InvalidateKeys()
        {
            var lifetime = TimeSpan.FromMilliseconds(this.KeyLifetime);

            // Force re-generation of all keys.
            while (true)
            {
                var oldKeys = this.m_keys;
                var newKeys = InvalidateKeys(this.m_keyGenerator, oldKeys, this.MaxFutureKeyCount + 1, lifetime);
                if (Interlocked.CompareExchange(ref this.m_keys, newKeys, oldKeys) == oldKeys)
                {
                    // The cache is set only after the swap succeeds; it points at the first fresh
                    // key, which is valid from now.
                    Volatile.Write(ref this.m_currentKey, newKeys[0]);
                    break;
                }
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Takes the token id of the key with the latest ValidTo, with ties going to the earlier
        /// key. It uses 0 when oldKeys is null or empty.
        /// </summary>
        private static PubSubSecurityKey[] InvalidateKeys(
            KeyGenerator keyGenerator,
            PubSubSecurityKey[] oldKeys,
            uint count,
            TimeSpan lifetime)
        {
            var lastUsedKeyId = 0u;
            if (oldKeys != null)
            {
                var keyTo = DateTime.MinValue;
                foreach (var key in oldKeys)
                {
                    if (key.ValidTo > keyTo)
                    {
                        keyTo = key.ValidTo;
                        lastUsedKeyId = key.SecurityTokenId;
                    }
                }
            }

            var now = DateTime.UtcNow;
            // lastUsedKeyId + 1 is passed as the last used id, and GenerateKeys adds one more. So
            // if the latest key has id 4, the fresh keys get ids 6, 7 and so on.
            return GenerateKeys(keyGenerator, lastUsedKeyId + 1, count, now, lifetime).ToArray();
        }

        /// <summary>
        /// Produces count back-to-back keys starting at now, with ids counting up from
        /// lastUsedTokenId + 1. With count 3, id 4 and lifetime L this gives 5 from now to now+L
        /// (unplanned), 6 from now+L to now+2L, and 7 from now+2L to now+3L.
        /// </summary>
        private static List<PubSubSecurityKey> GenerateKeys(
            KeyGenerator keyGenerator,
            uint lastUsedTokenId,
            uint count,
            DateTime now,
            TimeSpan lifetime)
        {
            var keys = new List<PubSubSecurityKey>();

            var keyTo = now + lifetime;
            var keyFrom = now;
            var nextId = lastUsedTokenId;
            for (var i = 0u; i < count; i++)
            {
                // True only on the first pass, since nextId starts equal to lastUsedTokenId and is
                // incremented at every comparison; that key gets now as its unplanned exchange
                // date.
                if (nextId++ == lastUsedTokenId)
                {
                    // Make first key unplanned key
                    keys.Add(keyGenerator(nextId, keyFrom, keyTo, now));
                }
                else
                {
                    keys.Add(keyGenerator(nextId, keyFrom, keyTo));
                }

                keyFrom = keyTo;
                keyTo = keyFrom + lifetime;
            }

            return keys;
        }

        /// <summary>
        /// Name, id and policy may be left null but not changed; changing one throws. A different
        /// folder returns BadRequestNotAllowed and nothing is changed.
        /// </summary>
        internal StatusCode Update(SecurityGroupDataType configuration)
        {
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }

            if (configuration.Name != null && configuration.Name != this.Name)
            {
                throw new InvalidOperationException("The name of a SecurityGroup cannot be changed.");
            }

            if (configuration.SecurityGroupId != null && configuration.SecurityGroupId != this.SecurityGroupId)
            {
                throw new InvalidOperationException("The SecurityGroupId of a SecurityGroup cannot be changed.");
            }

            if (configuration.SecurityPolicyUri != null && configuration.SecurityPolicyUri != this.SecurityPolicyUri)
            {
                throw new InvalidOperationException("The SecurityPolicyUri of a SecurityGroup cannot be changed.");
            }

            // A null folder compares as empty, matching how the constructor stored it.
            var folder = configuration.SecurityGroupFolder ?? (IEnumerable<string>)Array.Empty<string>();
            if (!this.SecurityGroupFolder.SequenceEqual(folder))
            {
                return StatusCodes.BadRequestNotAllowed;
            }

            // These properties are set before InvalidateKeys, which reads KeyLifetime and
            // MaxFutureKeyCount directly.
            this.KeyLifetime = configuration.KeyLifetime;
            this.MaxFutureKeyCount = configuration.MaxFutureKeyCount;
            this.MaxPastKeyCount = configuration.MaxPastKeyCount;
            this.RolePermissions = configuration.RolePermissions?.ToArray();
            this.GroupProperties = configuration.GroupProperties?.ToArray();

            this.m_keyParams = new KeyGenerationParams
            {
                MaxFutureKeyCount = this.MaxFutureKeyCount,
                MaxPastKeyCount = this.MaxPastKeyCount,
                Lifetime = TimeSpan.FromMilliseconds(this.KeyLifetime),
            };
            // Discards the existing keys so the new lifetime applies at once, then wakes the loop.
            // The loop rotates with the new parameters and restarts its wait at half the new
            // lifetime.
            this.InvalidateKeys();
            this.m_paramsChanged.Release();

            return StatusCodes.Good;
        }

        /// <summary>
        /// Copies the current settings into a data type, converting the arrays to the collection
        /// types it expects.
        /// </summary>
        internal SecurityGroupDataType ToDataType(PubSubDataTypeFlags flags)
        {
            return new SecurityGroupDataType
            {
                Name = this.Name,
                SecurityGroupFolder = (StringCollection)this.SecurityGroupFolder,
                KeyLifetime = this.KeyLifetime,
                SecurityPolicyUri = this.SecurityPolicyUri,
                MaxFutureKeyCount = this.MaxFutureKeyCount,
                MaxPastKeyCount = this.MaxPastKeyCount,
                SecurityGroupId = this.SecurityGroupId,
                RolePermissions = (RolePermissionTypeCollection)this.RolePermissions,
                GroupProperties = (KeyValuePairCollection)this.GroupProperties,
            };
        }

        /// <summary>
        /// Key generation already starts in the internal constructor, so starting completes at
        /// once.
        /// </summary>
        Task IPubSubSecurityGroup.StartAsync()
        {
            return Task.CompletedTask;
        }

        void IPubSubSecurityGroup.Pause()
        {
        }

        /// <summary>
        /// Written only when created, then swapped as a whole object.
        /// </summary>
        private class KeyGenerationParams
        {
            public uint MaxFutureKeyCount;
            public uint MaxPastKeyCount;
            public TimeSpan Lifetime;
        }

        /// <summary>
        /// keyData, when given, carries over existing key material, as TimeshiftKeys does.
        /// GenerateKeys sets unplannedKeyExchangeDate only on the first key of a fresh run.
        /// </summary>
        private delegate PubSubSecurityKey KeyGenerator(
            uint tokenId,
            DateTime validFrom,
            DateTime validTo,
            DateTime? unplannedKeyExchangeDate = null,
            byte[] keyData = null);

        /// <summary>
        /// Returns the cached key while its ValidTo has not passed; only ValidTo is checked, not
        /// ValidFrom. Otherwise it scans for a key covering now, caches it and returns it, or
        /// returns null if none covers now.
        /// </summary>
        public PubSubSecurityKey GetGoodSecurityKey()
        {
            var oldKey = this.m_currentKey;
            var now = DateTime.UtcNow;
            if (oldKey != null && oldKey.ValidTo >= now)
            {
                return oldKey;
            }

            foreach (var key in this.m_keys)
            {
                if (key.ValidTo >= now && key.ValidFrom <= now)
                {
                    this.m_currentKey = key;
                    return key;
                }
            }

            return null;
        }

        /// <summary>
        /// Tries the current key first, then scans by token id; returns null for ids already
        /// dropped or not yet generated.
        /// </summary>
        public PubSubSecurityKey GetSecurityKey(uint securityTokenId)
        {
            var goodKey = this.GetGoodSecurityKey();
            if (goodKey != null && goodKey.SecurityTokenId == securityTokenId)
            {
                return goodKey;
            }

            foreach (var key in this.m_keys)
            {
                if (key.SecurityTokenId == securityTokenId)
                {
                    return key;
                }
            }

            return null;
        }

        /// <summary>
        /// Does nothing; keys here come only from the local generator.
        /// </summary>
        void IPubSubSecurityGroup.RefetchKeys()
        {
        }

        /// <summary>
        /// Accepts only the Aes128-CTR and Aes256-CTR PubSub policies. Any other URI, including
        /// null, raises BadNotSupported.
        /// </summary>
        private static KeyGenerator CreateGenerator(string securityPolicyUri)
        {
            switch (securityPolicyUri)
            {
                case "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes128-CTR":
                    return (tokenId, validFrom, validTo, unplanned, key) =>
                        new Aes128CtrSecurityKey(tokenId, validFrom, validTo, unplanned, key);
                case "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes256-CTR":
                    return (tokenId, validFrom, validTo, unplanned, key) =>
                        new Aes256CtrSecurityKey(tokenId, validFrom, validTo, unplanned, key);
            }

            throw new StatusException(
                StatusCodes.BadNotSupported,
                $"The SecurityPolicy ({securityPolicyUri}) is not supported.");
        }


        /// <summary>
        /// Cancelling makes the loop's pending wait throw, which ends the loop. Instances built by
        /// the public constructors have no token source, so for them this does nothing.
        /// </summary>
        public void Dispose()
        {
            this.m_cts?.Cancel();
        }

        #region SecurityGroupModel - Constructors
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public SecurityGroupModel() : this(null, null)
        {
        }
        
        /// <summary>
        /// Initializes the object with the specified template.
        /// </summary>
        /// <remarks>
        /// The dummy argument is used to distinguish between the normal copy constructor and 
        /// a constructor used to initialize an instance using a template. The template can also be used to
        /// specify values for the children and references created with the instance.
        /// </remarks>
        public SecurityGroupModel(SecurityGroupModel template, DummyArgument dummy = null) : base(template)
        {
            // Copies only the five settings; keys, generator, name and folder are not copied.
            if (template != null)
            {
                this.KeyLifetime = template.KeyLifetime;
                this.MaxFutureKeyCount = template.MaxFutureKeyCount;
                this.MaxPastKeyCount = template.MaxPastKeyCount;
                this.SecurityGroupId = (string)((ICloneable)template.SecurityGroupId)?.Clone();
                this.SecurityPolicyUri = (string)((ICloneable)template.SecurityPolicyUri)?.Clone();
            }
        }
        #endregion

        #region KeyLifetime
        /// <summary>
        /// The time in milliseconds that a key shall remain valid before a new key needs to be fetched.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri="http://opcfoundation.org/UA/")] 
        public double KeyLifetime
        {
            get { return this.m_KeyLifetime; }
            set 
            { 
                this.SetField(ref this.m_KeyLifetime, value, nameof(KeyLifetime));
            }
        }
      #endregion

        #region MaxFutureKeyCount
        /// <summary>
        /// The maximum number of future keys that can be accessed using the GetSecurityKeys Method without requesting a new set of keys from the Security Key Server.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri="http://opcfoundation.org/UA/")] 
        public uint MaxFutureKeyCount
        {
            get { return this.m_MaxFutureKeyCount; }
            set 
            { 
                this.SetField(ref this.m_MaxFutureKeyCount, value, nameof(MaxFutureKeyCount));
            }
        }
      #endregion

        #region MaxPastKeyCount
        /// <summary>
        /// The maximum number of past keys that can be accessed using the GetSecurityKeys Method.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri="http://opcfoundation.org/UA/")] 
        public uint MaxPastKeyCount
        {
            get { return this.m_MaxPastKeyCount; }
            set 
            { 
                this.SetField(ref this.m_MaxPastKeyCount, value, nameof(MaxPastKeyCount));
            }
        }
      #endregion

        #region SecurityGroupId
        /// <summary>
        /// The unique identifier of the SecurityGroup.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri="http://opcfoundation.org/UA/")] 
        public string SecurityGroupId
        {
            get { return this.m_SecurityGroupId; }
            set 
            { 
                this.SetField(ref this.m_SecurityGroupId, value, nameof(SecurityGroupId));
            }
        }
      #endregion

        #region SecurityPolicyUri
        /// <summary>
        /// The URI of the Security Policy used to encrypt messages in this SecurityGroup.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri="http://opcfoundation.org/UA/")] 
        public string SecurityPolicyUri
        {
            get { return this.m_SecurityPolicyUri; }
            set 
            { 
                this.SetField(ref this.m_SecurityPolicyUri, value, nameof(SecurityPolicyUri));
            }
        }
      #endregion

        #region Method Dispatcher
        /// <summary>
        /// Returns a method dispatcher for the specified method.
        /// </summary>
        /// <remarks>
        /// This method must return null if the specified method does not belong to this object type.
        /// </remarks>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // Returns the same dispatcher for every object and method id; DispatchMethod rejects
            // unknown methods with BadMethodInvalid.
            return this.DispatchMethod;
        }
         #endregion

        #region Method Dispatchers
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // An assigned SecurityGroupMethods handler takes over both calls; otherwise this
            // instance handles them itself.
            var target = this.SecurityGroupMethods ?? this;
            
            if (target == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }
            
            // Passes this as the model argument, so an external handler knows which group to act
            // on.
            if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupType_ForceKeyRotation)
            {
                var resultCode = target.ForceKeyRotation(context, this);
                return resultCode;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupType_InvalidateKeys)
            {
                var resultCode = target.InvalidateKeys(context, this);
                return resultCode;
            }

            return StatusCodes.BadMethodInvalid;
        }
        #endregion

        /// <summary>
        /// The delegate used to dispatch methods for the SecurityGroupType.
        /// </summary>
        /// <remarks>
        /// An external object can be assigned to this instance using the SecurityGroup property.
        /// </remarks>

        public ISecurityGroupMethods SecurityGroupMethods { get; set; }


        /// <summary>
        /// The delegate used to dispatch asynchronous methods for the SecurityGroupType.
        /// </summary>
        /// <remarks>
        /// An external object can be assigned to this instance using the SecurityGroup property.
        /// </remarks>
        public ISecurityGroupAsyncMethods SecurityGroupAsyncMethods { get; set; }


        /// <summary>
        /// Returns a method dispatcher for the specified method.
        /// </summary>
        /// <remarks>
        /// This method must return null if the specified method does not belong to this object type.
        /// </remarks>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // Returns the same async dispatcher for every object and method id; unknown methods
            // end in BadMethodInvalid.
            return this.DispatchMethodAsync;
        }
        
        #region AsyncDispatchers
        /// <summary>
        /// The programmatic API use to dispatch method calls to an Object.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // The cast succeeds only when the runtime type implements ISecurityGroupAsyncMethods,
            // which this class's declaration does not list. Without that or an assigned handler,
            // the result is BadNotImplemented.
            var target = this.SecurityGroupAsyncMethods ?? this as ISecurityGroupAsyncMethods;

            // Neither method takes or returns arguments, so both collections stay empty in every
            // result.
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();
          
            if (target == null)
            {
                return new CallMethodResult {
                        StatusCode = StatusCodes.BadNotImplemented,
                        InputArgumentResults = inputArgumentResults,
                        OutputArguments = outputArguments
                    };
            }

            StatusCode callResultCode;
            if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupType_ForceKeyRotation)
            {
                // The handler receives the request's cancellation token, so a cancelled request
                // can stop it.
                callResultCode = await target.ForceKeyRotationAsync(context, this, context.CancellationToken).ConfigureAwait(false);
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupType_InvalidateKeys)
            {
                callResultCode = await target.InvalidateKeysAsync(context, this, context.CancellationToken).ConfigureAwait(false);
            }

            else
            {
                callResultCode = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult
            {
                StatusCode = callResultCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
    }
    #endregion
}
