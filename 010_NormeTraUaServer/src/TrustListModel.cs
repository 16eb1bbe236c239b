#region Using Directives

using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

#pragma warning disable CS1591

namespace NormeTra.UaServer
{
    #region ReadTrustListEventArgs Class
    public class ReadTrustListEventArgs : EventArgs
    {
        public ReadTrustListEventArgs(
            TrustListModel model,
            RequestContext context,
            TrustListMasks masks)
        {
            Model = model;
            Context = context;
            Masks = masks;
        }
        
        public TrustListModel Model
        {
            get; private set;
        }
        
        public RequestContext Context
        {
            get; private set;
        }
        
        public TrustListMasks Masks
        {
            get; private set;
        }
        
        public StatusCode StatusCode
        {
            get; set;
        }
        
        public TrustListDataType TrustList
        {
            get; set;
        }
    }
    #endregion
    
    #region WriteTrustListEventArgs Class
    public class WriteTrustListEventArgs : EventArgs
    {
        public WriteTrustListEventArgs(
            TrustListModel model,
            RequestContext context,
            TrustListDataType trustList)
        {
            Model = model;
            Context = context;
            TrustList = trustList;
        }
        
        public TrustListModel Model
        {
            get; private set;
        }
        
        public RequestContext Context
        {
            get; private set;
        }
        
        public TrustListDataType TrustList
        {
            get; private set;
        }
        
        public StatusCode StatusCode
        {
            get; set;
        }
        
        public bool RestartRequired
        {
            get; set;
        }
    }
    #endregion

    #region CertificateAddedEventArgs Class
    public class CertificateAddedEventArgs : EventArgs
    {
        public CertificateAddedEventArgs(
            TrustListModel model,
            RequestContext context,
            ICertificate certificate,
            bool isTrusted)
        {
            Model = model;
            Context = context;
            Certificate = certificate;
            IsTrusted = isTrusted;
        }
        
        public TrustListModel Model
        {
            get; private set;
        }
        
        public RequestContext Context
        {
            get; private set;
        }
        
        public ICertificate Certificate
        {
            get; private set;
        }

        public bool IsTrusted
        {
            get; private set;
        }
        
        public StatusCode StatusCode
        {
            get; set;
        }
    }
    #endregion

    #region RemoveCertificateEventArgs Class
    public class RemoveCertificateEventArgs : EventArgs
    {
        public RemoveCertificateEventArgs(
            TrustListModel model,
            RequestContext context,
            string thumbprint,
            bool isTrusted)
        {
            Model = model;
            Context = context;
            Thumbprint = thumbprint;
            IsTrusted = isTrusted;
        }
        
        public TrustListModel Model
        {
            get; private set;
        }
        
        public RequestContext Context
        {
            get; private set;
        }
        
        public string Thumbprint
        {
            get; private set;
        }

        public bool IsTrusted
        {
            get; private set;
        }

        public StatusCode StatusCode
        {
            get; set;
        }
    }
    #endregion

    
    #region TrustListModel Class
    #if (!OPCUA_EXCLUDE_TrustListModel)

    [UaTypeDefinition(NodeId = 12522u, NamespaceUri = Namespaces.OpcUa)]
    public class TrustListModel : FileModel, ITrustListMethods
    {
        #region Declarations
        private double? m_ActivityTimeout;
        private TrustListValidationOptions? m_DefaultValidationOptions;
        private DateTime m_LastUpdateTime;
        private double? m_UpdateFrequency;
        #endregion

        #region Events
        public event EventHandler<ReadTrustListEventArgs> ReadTrustListRequested;
        #endregion

        #region Events
        public event EventHandler<WriteTrustListEventArgs> WriteTrustListRequested;
        #endregion

        #region Events
        public event EventHandler<CertificateAddedEventArgs> AddCertificateRequested;
        #endregion

        #region Events
        public event EventHandler<RemoveCertificateEventArgs> RemoveCertificateRequested;
        #endregion

        #region Properties
        public string StorePath { get; set; }
        #endregion

        #region Methods

        public override StatusCode Open(
            RequestContext context,
            FileModel model,
            byte mode,
            out uint fileHandle)
        {
            fileHandle = 0;

            if (mode == 1)
            {
                return OpenWithMasks(context, this, (uint)(
                    TrustListMasks.TrustedCertificates |
                    TrustListMasks.TrustedCrls |
                    TrustListMasks.IssuerCertificates |
                    TrustListMasks.IssuerCrls), out fileHandle);
            }

            if (mode != 6)
            {
                return new StatusCode(StatusCodes.BadNotSupported, "The mode is not allowed.");
            }

            return base.Open(context, model, mode, out fileHandle);
        }

        public virtual StatusCode OpenWithMasks(
            RequestContext context,
            TrustListModel model,
            uint masks,
            out uint fileHandle)
        {
            fileHandle = 0;
            
            lock (Lock)
            {
                var buffer = new MemoryStream();
                
                var readEvent = ReadTrustListRequested;
                
                if (readEvent != null)
                {
                    var args = new ReadTrustListEventArgs(this, context, (TrustListMasks)masks);
                    readEvent(this, args);
                    
                    var result = args.StatusCode;
                    
                    if (result.IsBad())
                    {
                        return args.StatusCode;
                    }

                    if (args.TrustList == null)
                    {
                        args.TrustList = new TrustListDataType();
                    }
                    
                    var messageContext = new MessageContext()
                    {
                        NamespaceUris = context.NamespaceUris,
                        ServerUris = context.ServerUris,
                    };

                    var encoder = new BinaryEncoder(buffer, messageContext);
                    encoder.WriteEncodeable(null, args.TrustList, null);
                    buffer.Position = 0;
                }

                var result2 = base.Open(context, model, 1, out fileHandle);
                
                if (result2.IsGood())
                {
                    var fileHandleRef = FindHandle(context, fileHandle);
                    
                    if (fileHandleRef != null)
                    {
                        fileHandleRef.Stream = buffer;
                    }
                }

                return result2;
            }
        }

        public virtual StatusCode CloseAndUpdate(
            RequestContext context,
            TrustListModel model,
            uint fileHandle,
            out bool restartRequired)
        {
            restartRequired = false;
            
            lock (Lock)
            {
                var fileHandleRef = FindHandle(context, fileHandle);
                
                var messageContext = new MessageContext()
                {
                    NamespaceUris = context.NamespaceUris,
                    ServerUris = context.ServerUris,
                };

                fileHandleRef.Stream.Position = 0;
                var decoder = new BinaryDecoder(fileHandleRef.Stream, messageContext);

                var trustList = (TrustListDataType)decoder.ReadEncodeable(null, typeof(TrustListDataType));
                
                var writeEvent = WriteTrustListRequested;
                
                if (writeEvent != null)
                {
                    var args = new WriteTrustListEventArgs(this, context, trustList);
                    
                    writeEvent(this, args);
                    
                    var result = args.StatusCode;
                    
                    if (result.IsBad())
                    {
                        return args.StatusCode;
                    }

                    restartRequired = args.RestartRequired;
                }

                return base.Close(context, model, fileHandle);
            }
        }

        public StatusCode AddCertificate(
            RequestContext context,
            TrustListModel model,
            byte[] Certificate,
            bool IsTrustedCertificate)
        {
            lock (Lock)
            {
                ICertificate certificate = null;
                
                try
                {
                    certificate = SecurityUtils.LoadCertificate(Certificate, false);
                    
                    if (certificate == null || certificate.Thumbprint == null)
                    {
                        throw new MethodCallArgumentException("Certificate", "The certificate is not a valid DER encoded X509 entity.");
                    }
                }
                catch (Exception e)
                {
                    throw new MethodCallArgumentException("Certificate", new StatusCode(e, StatusCodes.BadOutOfRange, "The certificate is not a valid DER encoded X509 entity."));
                }
                
                var addEvent = AddCertificateRequested;
                
                if (addEvent == null)
                {
                    return StatusCodes.BadNotImplemented;
                }
                
                var args = new CertificateAddedEventArgs(this, context, certificate, IsTrustedCertificate);
                
                addEvent(this, args);
                
                return args.StatusCode;
            }
        }

        public StatusCode RemoveCertificate(
            RequestContext context,
            TrustListModel model,
            string thumbprint,
            bool isTrustedCertificate)
        {
            lock (Lock)
            {
                var removeEvent = RemoveCertificateRequested;
                
                if (removeEvent == null)
                {
                    return StatusCodes.BadNotImplemented;
                }

                var args = new RemoveCertificateEventArgs(this, context, thumbprint, isTrustedCertificate);
                
                removeEvent(this, args);

                return args.StatusCode;
            }
        }

        #endregion
        
        #region Constructors
        public TrustListModel() : this(null)
        {
        }

        public TrustListModel(TrustListModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null)
            {
                if (template.ActivityTimeout.HasValue) ActivityTimeout = template.ActivityTimeout;
                if (template.DefaultValidationOptions.HasValue) DefaultValidationOptions = template.DefaultValidationOptions;
                LastUpdateTime = template.LastUpdateTime;
                if (template.UpdateFrequency.HasValue) UpdateFrequency = template.UpdateFrequency;
            }
        }
        #endregion

        #region Public Properties

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double? ActivityTimeout
        {
		    get { return m_ActivityTimeout;  }
		    set
		    {
			    SetField(ref m_ActivityTimeout, value, "ActivityTimeout");
		    }
		}

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public TrustListValidationOptions? DefaultValidationOptions
        {
		    get { return m_DefaultValidationOptions;  }
		    set
		    {
			    SetField(ref m_DefaultValidationOptions, value, "DefaultValidationOptions");
		    }
		}

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime LastUpdateTime
        {
		    get { return m_LastUpdateTime;  }
		    set
		    {
			    SetField(ref m_LastUpdateTime, value, "LastUpdateTime");
		    }
		}

        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public double? UpdateFrequency
        {
		    get { return m_UpdateFrequency;  }
		    set
		    {
			    SetField(ref m_UpdateFrequency, value, "UpdateFrequency");
		    }
		}
        #endregion
        
        #region Overridden Methods
        public override CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return DispatchMethod;
        }

        public override CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        public override StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            ITrustListMethods methods = FileMethods as ITrustListMethods;
            
            if (methods == null)
            {
                methods = this;
            }

            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_AddCertificate)
            {
                StatusCode addCertificateResult = methods.AddCertificate(context, this, inputArguments[0].ToByteString(), inputArguments[1].ToBoolean());

                return addCertificateResult;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_CloseAndUpdate)
            {
                bool applyChangesRequired;
                StatusCode closeAndUpdateResult = methods.CloseAndUpdate(context, this, inputArguments[0].ToUInt32(), out applyChangesRequired);
                
                if (closeAndUpdateResult.IsGood())
                {
                    outputArguments[0] = new Variant(applyChangesRequired);
                }

                return closeAndUpdateResult;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_OpenWithMasks)
            {
                uint fileHandle;
                StatusCode openWithMasksResult = methods.OpenWithMasks(context, this, inputArguments[0].ToUInt32(), out fileHandle);
                
                if (openWithMasksResult.IsGood())
                {
                    outputArguments[0] = new Variant(fileHandle);
                }

                return openWithMasksResult;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_RemoveCertificate)
            {
                StatusCode removeCertificateResult = methods.RemoveCertificate(context, this, (inputArguments[0].IsNull)?null:inputArguments[0].ToString(), inputArguments[1].ToBoolean());

                return removeCertificateResult;
            }

            return base.DispatchMethod(context, methodHandle, inputArguments, inputArgumentResults, outputArguments);
        }

        public override async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            ITrustListAsyncMethods methods = FileAsyncMethods as ITrustListAsyncMethods ?? this as ITrustListAsyncMethods;
            
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments      = new VariantCollection();
            StatusCode result;
            
            if (methods == null)
            {
                result = StatusCodes.BadNotImplemented;
            }
            
            else if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_AddCertificate)
            {
                result = await methods.AddCertificateAsync(context, this, inputArguments[0].ToByteString(), inputArguments[1].ToBoolean(), context.CancellationToken).ConfigureAwait(false);
            }
            
            else if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_CloseAndUpdate)
            {
                var _result2 = await methods.CloseAndUpdateAsync(context, this, inputArguments[0].ToUInt32(), context.CancellationToken).ConfigureAwait(false);
                result = _result2.StatusCode;
                
                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(_result2.ApplyChangesRequired));
                }
            }
            
            else if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_OpenWithMasks)
            {
                var _result2 = await methods.OpenWithMasksAsync(context, this, inputArguments[0].ToUInt32(), context.CancellationToken).ConfigureAwait(false);
                result = _result2.StatusCode;
                
                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(_result2.FileHandle));
                }
            }
            
            else if (methodHandle.MethodDeclarationId == MethodIds.TrustListType_RemoveCertificate)
            {
                result = await methods.RemoveCertificateAsync(context, this, (inputArguments[0].IsNull)?null:inputArguments[0].ToString(), inputArguments[1].ToBoolean(), context.CancellationToken).ConfigureAwait(false);
            }
            
            else
            {
                return await base.DispatchMethodAsync(context, methodHandle, inputArguments).ConfigureAwait(false);
            }

            return new CallMethodResult()
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments,
            };
        }
		#endregion

        #region Nested Structures
        public struct CloseAndUpdateAsyncResult
        {
            public StatusCode StatusCode;
            public bool ApplyChangesRequired;
        }

        public struct OpenWithMasksAsyncResult
        {
            public StatusCode StatusCode;
            public uint FileHandle;
        }
        #endregion

    }
    #endif
    #endregion
}
#pragma warning restore CS1591
