using System;
using System.Collections.Generic;

using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Represents a user identity.
    /// </summary>
    public class UserIdentity
    {
        #region Private Members

        /// <summary>
        /// Created once per instance and exposed through ScopeIds, so callers change membership by
        /// editing this list in place.
        /// </summary>
        private readonly List<uint> m_groupIds;
        #endregion

        #region Public Members

        /// <summary>
        /// Initializes a new instance of the <see cref="UserIdentity"/> class.
        /// </summary>
        public UserIdentity()
        {
            // A default-built identity is anonymous with no groups, roles or credentials.
            TokenType = UserTokenType.Anonymous;
            m_groupIds = new List<uint>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="UserIdentity"/> class.
        /// </summary>
        /// <param name="token">The token.</param>
        public UserIdentity(NormeTra.UaBase.UserIdentityToken token)
            : this(token, false)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="UserIdentity"/> class.
        /// </summary>
        /// <param name="token">The token.</param>
        /// <param name="isAdministrator">if set to <c>true</c> [is administrator].</param>
        public UserIdentity(NormeTra.UaBase.UserIdentityToken token, bool isAdministrator)
        {
            TokenType = UserTokenType.Anonymous;
            IsAdministrator = isAdministrator;
            m_groupIds = new List<uint>();

            // Administrators always start in group 1; other callers start with an empty group
            // list.
            if (isAdministrator)
            {
                m_groupIds.Add(1u);
            }

            // A token of any other type, or null, leaves the identity anonymous.
            var userNameToken = token as NormeTra.UaBase.UserNameIdentityToken;

            if (userNameToken != null)
            {
                TokenType = UserTokenType.UserName;
                UserName = userNameToken.UserName;
                // Keeps the decrypted password in memory on this object for later checks.
                Password = userNameToken.DecryptedPassword;
            }

            // Checked after the user-name case; a token matching both casts ends up as
            // Certificate.
            var x509Token = token as NormeTra.UaBase.X509IdentityToken;

            if (x509Token != null)
            {
                TokenType = UserTokenType.Certificate;
                Certificate = x509Token.Certificate;
            }
        }

        /// <summary>
        /// Gets or sets the type of the token.
        /// </summary>
        /// <value>
        /// The type of the token.
        /// </value>
        public NormeTra.UaBase.UserTokenType TokenType { get; set; }

        /// <summary>
        /// Gets the name of the display.
        /// </summary>
        /// <value>
        /// The name of the display.
        /// </value>
        public String DisplayName
        {
            get
            {
                // Falls back to the token type's name, e.g. "UserName" when the user name is null.
                if (UserName != null && TokenType == UserTokenType.UserName)
                {
                    return UserName;
                }

                if (Certificate != null && TokenType == UserTokenType.Certificate)
                {
                    return Certificate.CommonName;
                }

                return TokenType.ToString();
            }
        }

        /// <summary>
        /// Gets the identifier of the client user.
        /// </summary>
        /// <value>
        /// The identifier of the client user.
        /// </value>
        public String ClientUserId
        {
            get
            {
                // Anonymous users have no client user id, so callers must handle null.
                if (TokenType == UserTokenType.Anonymous)
                {
                    return null;
                }

                if (UserName != null && TokenType == UserTokenType.UserName)
                {
                    return UserName;
                }

                if (Certificate != null && TokenType == UserTokenType.Certificate)
                {
                    // The subject name is normalized so the same certificate always gives the same
                    // id string.
                    return NormeTra.UaBase.SecurityUtils.NormalizeSubjectName(Certificate.SubjectName);
                }

                // Reached only when the credential for the token type is null, or for an unhandled
                // token type.
                return TokenType.ToString();
            }
        }

        /// <summary>
        /// Gets or sets the name of the user.
        /// </summary>
        /// <value>
        /// The name of the user.
        /// </value>
        public String UserName { get; set; }
        /// <summary>
        /// Gets or sets the password.
        /// </summary>
        /// <value>
        /// The password.
        /// </value>
        public String Password { get; set; }

        /// <summary>
        /// Gets a value indicating whether this instance is administrator.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is administrator; otherwise, <c>false</c>.
        /// </value>
        public bool IsAdministrator { get; set; }

        /// <summary>
        /// Gets the certificate.
        /// </summary>
        /// <value>
        /// The certificate.
        /// </value>
        public NormeTra.UaBase.ICertificate Certificate { get; set; }

        /// <summary>
        /// Gets the groups to which the user belongs.
        /// </summary>
        /// <value>
        /// The group ids.
        /// </value>
        public List<uint> ScopeIds
        {
            get { return m_groupIds; }
        }

        /// <summary>
        /// Gets or sets the role ids.
        /// </summary>
        /// <value>
        /// The role ids.
        /// </value>
        public UInt32[] RoleIds { get; set; }

        /// <summary>
        /// The this user has to change its password, because it is expired (or explicitly set so)
        /// </summary>
        /// <value>
        ///   <c>true</c> if [must change password]; otherwise, <c>false</c>.
        /// </value>
        public bool MustChangePassword { get; set; }

        /// <summary>
        /// Returns true if the objects are equal.
        /// </summary>
        /// <param name="other">The other.</param>
        /// <returns></returns>
        public bool Equals(UserIdentity other)
        {
            // Reference check first, so comparing an instance to itself skips the field checks.
            if (Object.ReferenceEquals(other, this))
            {
                return true;
            }

            if (other == null)
            {
                return false;
            }

            // Identities with different token types are never equal, even with the same user name.
            if (other.TokenType != TokenType)
            {
                return false;
            }

            // All anonymous identities compare equal, whatever their groups or roles.
            if (TokenType == UserTokenType.Anonymous)
            {
                return true;
            }

            if (TokenType == UserTokenType.UserName)
            {
                // Only the user name is compared; password, groups, roles and administrator flag
                // are ignored.
                return other.UserName == UserName;
            }

            if (TokenType == UserTokenType.Certificate)
            {
                // When either certificate is null, equal only if both are null.
                if (other.Certificate == null || Certificate == null)
                {
                    return other.Certificate == Certificate;
                }
                
                // Certificates are matched by thumbprint, so two objects for the same certificate
                // compare equal.
                return other.Certificate.Thumbprint == Certificate.Thumbprint;
            }
                
            // Other token types compare equal once their types match.
            return true;
        }

        /// <summary>
        /// Determines whether the specified <see cref="object" />, is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="object" /> to compare with this instance.</param>
        /// <returns>
        ///   <c>true</c> if the specified <see cref="object" /> is equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(Object obj)
        {
            return Equals(obj as UserIdentity);
        }

        /// <summary>
        /// Returns a <see cref="System.Int32" /> that represents a hash code for this instance.
        /// </summary>
        /// <returns>
        /// A <see cref="System.Int32" /> that represents a hash code for this instance.
        /// </returns>
        public override int GetHashCode()
        {
            // Uses only the fields Equals compares, so equal identities give equal hashes.
            var hash = TokenType.GetHashCode();

            if (TokenType == UserTokenType.UserName && UserName != null)
            {
                // Replaces rather than combines with the type hash, matching Equals comparing only
                // the user name here.
                hash = UserName.GetHashCode();
            }

            if (TokenType == UserTokenType.Certificate && Certificate != null)
            {
                // Added to the token-type hash; equal thumbprints still give equal hashes.
                hash += Certificate.Thumbprint.GetHashCode();
            }

            return hash;
        }

        #endregion
    }
}
