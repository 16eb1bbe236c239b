using System;
using NormeTra.UaBase;
using System.Collections.Generic;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// The internal struct storing information about a group of public security keys.
    /// </summary>
    internal readonly struct AbsoluteSecurityGroupId: IEquatable<AbsoluteSecurityGroupId>
    {
        /// <summary>
        /// The security group id for the group of security keys.
        /// </summary>
        public string SecurityGroupId { get; }

        /// <summary>
        /// The security key service that provides the group of pubic keys.
        /// </summary>
        public string SksUri { get; }

        /// <summary>
        /// Constructs a new instance of a the key.
        /// </summary>
        /// <exception cref="ArgumentNullException"> If the <paramref name="securityGroupId"/> is null.</exception>
        /// <exception cref="ArgumentNullException"> If the <paramref name="sksUri"/> is null.</exception>
        /// <param name="securityGroupId">The security group id for the group of security keys.</param>
        /// <param name="sksUri">The security key service that provides the group of pubic keys.</param>
        public AbsoluteSecurityGroupId(string securityGroupId, string sksUri)
        {
            // Both parts must be non-null, so a constructed key never holds null. Only
            // default(AbsoluteSecurityGroupId) has null parts, and Equals and GetHashCode still
            // accept those.
            if (securityGroupId == null)
                throw new ArgumentNullException(nameof(securityGroupId));
            
            if (sksUri == null)
                throw new ArgumentNullException(nameof(sksUri));
                
            SecurityGroupId = securityGroupId;
            SksUri = sksUri;
        }
        
        /// <summary>
        /// See <see cref="IEquatable{AbsoluteSecurityGroupId}"/>.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is AbsoluteSecurityGroupId other)
            {
                return Equals(other);
            }

            return false;
        }
        
        /// <summary>
        /// See <see cref="IEquatable{AbsoluteSecurityGroupId}"/>.
        /// </summary>
        public bool Equals(AbsoluteSecurityGroupId other)
        {
            // The comparison is ordinal and case-sensitive: "Group1" differs from "group1". The
            // same group id from a different key service is also a different key.
            return SecurityGroupId == other.SecurityGroupId &&
                   SksUri == other.SksUri;
        }
        
        /// <summary>
        /// Function executes a hash code that is usable for <see cref="Dictionary&lt;TKey,TValue&gt;"/>.
        /// </summary>
        public override int GetHashCode()
        {
            // Each string hash is folded in with the multiplier, wrapping on overflow in the
            // default unchecked context: hash = (2070736585 × -1521134295 + h(SecurityGroupId)) ×
            // -1521134295 + h(SksUri). Swapping the two parts changes the hash, which matches
            // Equals telling them apart.
            var hashCode = 2070736585;
            
            // String hashes in .NET are randomized per process, so this value must not be stored
            // or sent to another process.
            hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(SecurityGroupId);
            hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(SksUri);
            return hashCode;
        }
        
        /// <summary>
        /// See <see cref="IEquatable{AbsoluteSecurityGroupId}"/>
        /// </summary>
        public static bool operator== (AbsoluteSecurityGroupId left, AbsoluteSecurityGroupId right)
        {
            // Calls the typed Equals overload, so the struct is not boxed.
            return left.Equals(right);
        }
        
        /// <summary>
        /// See <see cref="IEquatable{AbsoluteSecurityGroupId}"/>
        /// </summary>
        public static bool operator!= (AbsoluteSecurityGroupId left, AbsoluteSecurityGroupId right)
        {
            return !(left == right);
        }
    }
}
