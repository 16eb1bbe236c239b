/*
 * Wraps the validation arguments of an untrusted user certificate for server event handlers.
 * Certificate, issuers, stores and error are read straight from the wrapped arguments, and Accept
 * writes back to them, so a handler's decision reaches the validation.
 */
namespace NormeTra.UaServer
{
    #region Using Directives
    using System;
    using System.Collections.Generic;

    using NormeTra.UaBase;
    #endregion

    /// <summary>
    /// The arguments sent when an untrusted user certificate is validated.
    /// </summary>
    public class UntrustedUserCertificateEventArgs : EventArgs
    {
        #region Private Fields
        private readonly CertificateValidationEventArgs m_args;
        #endregion

        #region Constructors
        public UntrustedUserCertificateEventArgs(ServerManager server, CertificateValidationEventArgs args)
        {
            Server = server;
            Persist = false;
            m_args = args;
        }
        #endregion

        #region Public Properties
        public ServerManager Server { get; private set; }

        public ICertificateValidator CertificateValidator => m_args.CertificateValidator;

        public StatusCode ValidationError => m_args.Error;

        public ICertificate Certificate => m_args.Certificate;

        public IList<ICertificate> Issuers => m_args.Issuers;

        public ICertificateStore TrustedStore => m_args.TrustedStore;

        public ICertificateStore IssuerStore => m_args.IssuerStore;

        public bool Accept
        {
            get => m_args.Accept;
            set => m_args.Accept = value;
        }

        /// <summary>
        /// Persist starts false and is held only in this object, not in the wrapped arguments.
        /// </summary>
        public bool Persist { get; set; }
        #endregion
    }
}
