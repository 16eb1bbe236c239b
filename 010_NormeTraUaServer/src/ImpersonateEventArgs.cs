using System;

using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// The context for the callback handler for ImpersonateUser events.
    /// </summary>
    public class ImpersonateEventArgs : EventArgs
    {
        #region Private Members

        /// <summary>
        /// Set once by the constructor; the channel the session's activate request arrived on.
        /// </summary>
        private readonly SecureChannelContext m_secureChannelContext;
        private readonly UserIdentityToken m_newIdentity;
        private readonly UserTokenPolicy m_userTokenPolicy;
        /// <summary>
        /// Defaults to a zero status code until a handler sets it; a handler reports a rejected
        /// token here.
        /// </summary>
        private StatusCode m_identityValidationError;
        /// <summary>
        /// Starts null; a handler assigns the identity the session should run as after the token is
        /// accepted.
        /// </summary>
        private UserIdentity m_identity;
        [Obsolete]
        private UserIdentity m_effectiveIdentity;
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ImpersonateEventArgs"/> class.
        /// </summary>
        /// <param name="secureChannelContext">The secure channel context.</param>
        /// <param name="newIdentity">The new identity.</param>
        /// <param name="userTokenPolicy">The user token policy.</param>
        public ImpersonateEventArgs(SecureChannelContext secureChannelContext, UserIdentityToken newIdentity, UserTokenPolicy userTokenPolicy)
        {
            // Stored as passed with no null check, so a handler may see a null token or policy.
            m_newIdentity = newIdentity;
            m_userTokenPolicy = userTokenPolicy;
            m_secureChannelContext = secureChannelContext;
        }

        #endregion

        #region Public Members

        /// <summary>
        /// Gets the secure channel context.
        /// </summary>
        /// <value>
        /// The secure channel context.
        /// </value>
        public SecureChannelContext SecureChannelContext
        {
            get { return m_secureChannelContext; }
        }

        /// <summary>
        /// Gets the new identity.
        /// </summary>
        /// <value>
        /// The new identity.
        /// </value>
        public UserIdentityToken NewIdentity
        {
            get { return m_newIdentity; }
        }

        /// <summary>
        /// Gets the user token policy.
        /// </summary>
        /// <value>
        /// The user token policy.
        /// </value>
        public UserTokenPolicy UserTokenPolicy
        {
            get { return m_userTokenPolicy; }
        }

        /// <summary>
        /// Gets or sets the identity.
        /// </summary>
        /// <value>
        /// The impersonated user.
        /// </value>
        public UserIdentity Identity
        {
            get { return m_identity; }
            // No validation on set; null leaves the session with no identity assigned.
            set { m_identity = value; }
        }

        /// <summary>
        /// Gets or sets the effective identity.
        /// </summary>
        /// <value>
        /// The impersonated user.
        /// </value>
        [Obsolete("This property will be removed in future release. Use ImpersonateEventArgs.Identity instead.")]
        public UserIdentity EffectiveIdentity
        {
            get { return m_effectiveIdentity; }
            // Stored separately from Identity, so setting one never updates the other.
            set { m_effectiveIdentity = value; }
        }

        /// <summary>
        /// Gets or sets the identity validation error.
        /// </summary>
        /// <value>
        /// The identity validation error.
        /// </value>
        public StatusCode IdentityValidationError
        {
            get { return m_identityValidationError; }
            set { m_identityValidationError = value; }
        }
            
        #endregion
    }
}
