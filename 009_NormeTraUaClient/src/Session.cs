using System;
using System.Collections.Generic;
using NormeTra.UaBase;
using static NormeTra.UaBase.StatusCodes;

namespace NormeTra.UaClient
{
    public partial class Session : IDisposable, IMapperContext
    {
		#region Private Methods
		private void OnChangeUserComplete(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
			{
                TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnChangeUserComplete(SessionId={0})", m_sessionId);
            }

			// AsyncState is the ChangeUserAsyncResult that BeginChangeUser passed as state. Its
			// Session is the channel the request went out on.
			ChangeUserAsyncResult async = (ChangeUserAsyncResult)result.AsyncState;

			try
			{							
				ResponseHeader response = async.Session.EndActivateSession(
					result,
					out var serverNonce,
					out var results,
					out var diagnosticInfos);

                // Activation can finish after the session has left the Connected state, or after
                // the async result was already completed by another path. In either case the
                // response is dropped and the caller gets BadOperationAbandoned, so neither the
                // identity nor the nonce is taken from it.
                if (m_state != State.Connected || async.IsCompleted)
                {
                    async.Fault(BadOperationAbandoned);
                    return;
                }

                lock (m_lock)
                {
                    // save the server nonce for the next operation.
                    UserIdentity = async.UserIdentity;
                    // The new nonce is stored both on the session and on the async result.
                    // BeginChangeUser signs the next request with m_serverNonce, so a stale nonce
                    // here would make the following client signature and identity token use the
                    // wrong value.
                    m_serverNonce = async.ServerNonce = serverNonce;
                }

                // check for password expiration.
                if (response.ServiceResult == 0x00EF0000u)
                {
					// This is raised after the new identity is stored and before the operation is
					// reported complete. Handlers can therefore already see the changed
					// UserIdentity.
					PasswordChangeRequired?.Invoke(this, new EventArgs());
                }

				async.OperationCompleted();
			}
			catch (Exception e)
			{
				async.Fault(e);
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
				{
                    TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnChangeUserComplete");
				}
			}
		}

		private void OnChangePasswordComplete(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
			{
                TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnChangePasswordComplete(SessionId={0})", m_sessionId);
            }

			ChangePasswordAsyncResult async = (ChangePasswordAsyncResult)result.AsyncState;

			try
			{
				async.Session.EndCall(result, out var results, out var diagnosticInfos);

                // If the session disconnected while the call was in flight, the outcome is
                // reported as abandoned, even when the server accepted the change. In that case
                // the cached password is left unchanged.
                if (m_state != State.Connected || async.IsCompleted)
                {
                    async.Fault(BadOperationAbandoned);
                    if (TraceBase<TraceClientModuleInfo>.IncludeWarning)
                    {
                        TraceBase<TraceClientModuleInfo>.Warning("Change user password failed with StatusCode: BadOperationAbandoned.");
                    }
                    return;
                }

				// Exactly one method was called, so only results[0] is examined.
				if (results[0].StatusCode.IsBad())
                {
					async.Fault(results[0].StatusCode);
                    if (TraceBase<TraceClientModuleInfo>.IncludeWarning)
                    {
                        TraceBase<TraceClientModuleInfo>.Warning($"Change user password failed with StatusCode: {results[0].StatusCode}.");
                    }
                    return;
                }

				// The cached password is updated only after the server reports success. Later
				// activations then send the new password.
				lock (m_lock)
				{
					UserIdentity.Password = async.NewPassword;
				}

                async.OperationCompleted();
                if (TraceBase<TraceClientModuleInfo>.IncludeInfo)
                {
                    TraceBase<TraceClientModuleInfo>.Info($"Change user password successful.");
                }
				
			}
			catch (Exception e)
			{
				async.Fault(e);
                if (TraceBase<TraceClientModuleInfo>.IncludeWarning)
                {
                    TraceBase<TraceClientModuleInfo>.Warning(e, $"Change user password failed!");
                }
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
				{
                    TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnChangePasswordComplete");
				}
			}
		}

        private void OnBrowseComplete(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
			{
                TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnBrowseComplete(SessionId={0})", m_sessionId);
            }

			// The state object is the BrowseAsyncResult created in BeginBrowse. It holds the
			// request's browse descriptions for validation.
			BrowseAsyncResult async = (BrowseAsyncResult)result.AsyncState;

			try
			{
				BrowseResultCollection results = null;
				DiagnosticInfoCollection diagnosticInfos = null;

				ResponseHeader response = async.Session.EndBrowse(result, out results, out diagnosticInfos);

				// If the session was replaced while the request was outstanding, this response
				// belongs to a channel that is no longer current, so it is discarded.
				if (!Object.ReferenceEquals(async.Session, m_session))
				{
					async.Fault(BadOperationAbandoned);
					return;
				}

				// Responses are validated against the request collection before any element is
				// indexed.
				ClientBase.ValidateResponse(results, async.NodesToBrowse);
				ClientBase.ValidateDiagnosticInfos(diagnosticInfos, async.NodesToBrowse);

				// Any status that is not Good fails the whole operation. That includes Uncertain.
				// The exception carries the index, the diagnostics and the string table.
				for (int ii = 0; ii < results.Count; ii++)
				{
					if (!results[ii].StatusCode.IsGood())
					{
						throw new StatusException(new StatusCode(
							results[ii].StatusCode,
							ii,
							diagnosticInfos,
							response.StringTable));
					}
				}

                // Only one node is sent per request, so the single result is the answer.
                async.Result = results[0];
                async.OperationCompleted();
            }
			catch (Exception e)
			{
				async.Fault(e);
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
				{
                    TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnBrowseComplete");
                }
			}
        }
        
        private void OnBrowseNextComplete(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
			{
                TraceBase<TraceClientModuleInfo>.ProgramFlow("=> Session.OnBrowseNextComplete(SessionId={0})", m_sessionId);
            }

			// BrowseNext reuses BrowseAsyncResult. Here ContinuationPoints is set, and
			// NodesToBrowse is not.
			BrowseAsyncResult async = (BrowseAsyncResult)result.AsyncState;

			try
			{
				BrowseResultCollection results = null;
				DiagnosticInfoCollection diagnosticInfos = null;

				ResponseHeader response = async.Session.EndBrowseNext(result, out results, out diagnosticInfos);

				if (!Object.ReferenceEquals(async.Session, m_session))
				{
					async.Fault(BadOperationAbandoned);
					return;
				}

				// BrowseNext is validated against the continuation points that were sent, because
				// no browse descriptions exist for it.
				ClientBase.ValidateResponse(results, async.ContinuationPoints);
				ClientBase.ValidateDiagnosticInfos(diagnosticInfos, async.ContinuationPoints);

				for (int ii = 0; ii < results.Count; ii++)
				{
					if (!results[ii].StatusCode.IsGood())
					{
						throw new StatusException(new StatusCode(
							results[ii].StatusCode,
							ii,
							diagnosticInfos,
							response.StringTable));
					}
				}

				// Like the browse callback, this reports only the first result. That matches the
				// single continuation point that is sent.
				async.Result = results[0];
				async.OperationCompleted();
			}
			catch (Exception e)
			{
				async.Fault(e);
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeProgramFlow)
				{
					TraceBase<TraceClientModuleInfo>.ProgramFlow("<= Session.OnBrowseNextComplete");
				}
			}
        }
		#endregion
		#region Service Methods
		/// <summary>
		/// Changes the user identity associated with the session.
		/// </summary>
		/// <param name="userIdentity">The user identity to use.</param>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndChangeUser method.</returns>
		public IAsyncResult BeginChangeUser(
			UserIdentity      userIdentity,
			RequestSettings   settings,
			AsyncCallback     callback,
			Object            userData)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.BeginChangeUser(UserIdentity={0}, SessionId={1})", userIdentity, m_sessionId);
            }

			try
			{
				CheckSessionState(State.Connected);

				RequestHeader requestHeader = GetRequestHeader(settings);

				// RequestSettings falls back to DefaultRequestSettings when none are given. The
				// timeout is taken from the header, which was already built from the same
				// settings.
				ChangeUserAsyncResult async = new ChangeUserAsyncResult(callback, userData, (int)requestHeader.TimeoutHint)
				{
					Session = m_session,
					RequestSettings = (settings == null) ? DefaultRequestSettings : settings,
					UserIdentity = userIdentity,
				};

				// process request.
				SignatureData serverSignature = null;
				UserIdentityToken identityToken = null;
				SignatureData userTokenSignature = null;

				// The certificate check runs only on an endpoint with no message security, and
				// only when the requested identity is a user name. That is the case where
				// a password token would travel without channel protection.
				if (EndpointDescription.SecurityMode == MessageSecurityMode.None
					&& userIdentity != null
					&& userIdentity.IdentityType == UserIdentityType.UserName)
				{
					// Validate server certificate.
					ICertificate serverCertificate = SecurityUtils.LoadCertificate(EndpointDescription.ServerCertificate, false);
					// The chain is loaded from the same endpoint certificate bytes, so that
					// ValidateCertificate can check the whole chain, not just the leaf.
					ICertificate[] chain = SecurityUtils.LoadCertificateChain(EndpointDescription.ServerCertificate);

					string applicationUri = null;

					if (EndpointDescription.Server != null)
					{
						applicationUri = EndpointDescription.Server.ApplicationUri;

						// An empty ApplicationUri is accepted on its own. It becomes an error only
						// when a gateway server URI is also given.
						if (string.IsNullOrEmpty(applicationUri))
						{
							if (!string.IsNullOrEmpty(EndpointDescription.Server.GatewayServerUri))
							{
								throw new ArgumentException(
									"The Server.ApplicationUri must not be null when Server.GatewayServerUri is specified.",
									nameof(EndpointDescription));
							}
						}
					}

					// With no certificate, the request goes on only if insecure credentials are
					// allowed, or if an InsecureCredentials fallback is set.
					if (serverCertificate != null)
					{
						ValidateCertificate(serverCertificate, chain, applicationUri, EndpointDescription.EndpointUrl, false);
					}
					// Throw exception only if there is no certificate present and no unencrypted credentials fallback is allowed.
					else if (!AllowInsecureCredentials && InsecureCredentials == null)
					{
						throw new StatusException(0x80890000u, "Server endpoint does not have a certificate assigned. Password would be insecure.");
					}
				}

				// The signature and the token are built under m_lock. This keeps them consistent
				// with a nonce that OnChangeUserComplete may be replacing at the same moment.
				lock (m_lock)
				{
					// prepare client signature.
					serverSignature = GetClientSignature(EndpointDescription.SecurityPolicyUri, m_serverCertificate, m_serverNonce);

					// prepare user identity token.
                    identityToken = GetUserIdentityToken(
						userIdentity,
						EndpointDescription,
						m_serverCertificate,
						m_serverNonce,
						out userTokenSignature);
				}
				
				// The callback runs OnChangeUserComplete, and only that callback replaces
				// UserIdentity and the stored server nonce. A failed or abandoned activation
				// therefore leaves the session on its previous identity.
				async.Session.BeginActivateSession(
					requestHeader,
					serverSignature,
					new SignedSoftwareCertificateCollection(),
					(PreferredLocales != null)
					? new StringCollection(PreferredLocales)
					: new StringCollection(),
					new ExtensionObject(identityToken),
					userTokenSignature,
					OnChangeUserComplete,
					async);

				return async;
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.BeginChangeUser");
                }
			}
		}


        /// <summary>
        /// Finishes an asynchronous change user operation.
        /// </summary>
        /// <param name="result">The result of the operation.</param>
        public void EndChangeUser(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.EndChangeUser(SessionId={0})", m_sessionId);
            }

			try
			{
				// This blocks until the operation finishes. A fault recorded by the callback
				// surfaces here.
				AsyncResultBase.WaitForComplete(result);
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.EndChangeUser");
				}
			}
		}
		
		/// <summary>
		/// Changes the password assoicated with the session.
		/// </summary>
		/// <param name="oldUserPassword">The current password.</param>
		/// <param name="newUserPassword">The new password.</param>
		public void ChangePassword(string oldUserPassword, string newUserPassword)
		{
			ChangePassword(oldUserPassword, newUserPassword, null);
		}

		/// <summary>
		/// Changes the password assoicated with the session.
		/// </summary>
		/// <param name="oldUserPassword">The current password.</param>
		/// <param name="newUserPassword">The new password.</param>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		public void ChangePassword(string oldUserPassword, string newUserPassword, RequestSettings settings)
		{
			// This is the blocking form: it starts the call and waits on it at once, with no
			// callback.
			IAsyncResult result = BeginChangePassword(oldUserPassword, newUserPassword, settings, null, null);
			EndChangePassword(result);
		}

		/// <summary>
		/// Changes the password asynchronously.
		/// </summary>
		/// <param name="oldUserPassword">The current password.</param>
		/// <param name="newUserPassword">The new password.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndChangePassword method.</returns>
		public IAsyncResult BeginChangePassword(string oldUserPassword, string newUserPassword, AsyncCallback callback, object userData)
		{
			return BeginChangePassword(oldUserPassword, newUserPassword, null, callback, userData);
		}

		/// <summary>
		/// Changes the password assoicated with the session asynchronously.
		/// </summary>
		/// <param name="oldUserPassword">The current password.</param>
		/// <param name="newUserPassword">The new password.</param>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndChangePassword method.</returns>
		public IAsyncResult BeginChangePassword(string oldUserPassword, string newUserPassword, RequestSettings settings, AsyncCallback callback, object userData)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.BeginChangePassword(SessionId={0})", m_sessionId);
            }

			// Unlike the other Begin methods, this one builds the header and checks its
			// preconditions before the try block. A failure here therefore skips the closing
			// interface-call trace.
			var requestHeader = GetRequestHeader(settings);

			CheckSessionState(State.Connected);

			// Passwords go into the method arguments as plain strings. For that reason this call
			// requires a SignAndEncrypt channel.
			if (EndpointDescription.SecurityMode != MessageSecurityMode.SignAndEncrypt)
			{
				throw new StatusException((StatusCode)0x80E60000u);
			}

			// Only a session that is signed in with a user name has a password that can be
			// changed.
			if (UserIdentity == null || UserIdentity.IdentityType != UserIdentityType.UserName)
			{
				throw new StatusException((StatusCode)0x803D0000u);
			}

			try
			{
				ChangePasswordAsyncResult async = new ChangePasswordAsyncResult(callback, userData, (int)requestHeader.TimeoutHint)
				{
					Session = m_session,
					NewPassword = newUserPassword
				};

				// The old and new passwords are passed in this order as the two input arguments of
				// the ChangePassword method on the UserManagement object.
				CallMethodRequest method = new CallMethodRequest()
				{
					MethodId = MethodIds.UserManagementType_ChangePassword,
					ObjectId = ObjectIds.UserManagement,
					InputArguments = new VariantCollection() { new Variant(oldUserPassword), new Variant(newUserPassword) },
					UserData = userData
				};
				var methodsToCall = new CallMethodRequestCollection() { method };

				async.Session.BeginCall(
					requestHeader,
					methodsToCall,
                    OnChangePasswordComplete,
					async);

				return async;
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.BeginChangePassword");
                }
			}
		}

		/// <summary>
		/// Finishes an asynchronous change password operation.
		/// </summary>
		/// <param name="result">The result of the operation.</param>
		public void EndChangePassword(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.EndChangePassword(SessionId={0})", m_sessionId);
            }

			try
			{
				AsyncResultBase.WaitForComplete(result);
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.EndChangePassword");
                }
			}
		}

		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="browseContext">The context for the browse operation.</param>
		/// <param name="settings">The settings.</param>
		/// <param name="continuationPoint">A opaque token which is attached to the result.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<ReferenceDescription> Browse(
			NodeId          nodeToBrowse,
			BrowseContext   browseContext,
			RequestSettings settings,
			out byte[]      continuationPoint)
		{
			// Each synchronous Browse overload is a Begin call followed straight away by EndBrowse
			// on the same thread.
			IAsyncResult result = BeginBrowse(nodeToBrowse, browseContext, settings, null, null);
			return EndBrowse(result, out continuationPoint);
		}
		
		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="browseContext">The context for the browse operation.</param>
		/// <param name="continuationPoint">A opaque token which is attached to the result.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<ReferenceDescription> Browse(
			NodeId nodeToBrowse,
			BrowseContext browseContext,
			out byte[] continuationPoint)
		{
			IAsyncResult result = BeginBrowse(nodeToBrowse, browseContext, null, null, null);
			return EndBrowse(result, out continuationPoint);
		}
		
		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="continuationPoint">A opaque token which is attached to the result.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<ReferenceDescription> Browse(
			NodeId nodeToBrowse,
			out byte[] continuationPoint)
		{
			// The defaults are hierarchical forward references including subtypes, with all node
			// classes and all result fields. A MaxReferencesToReturn of 0 leaves the page size to
			// the server, and a non-null continuation point signals that more references remain.
			var browseContext = new BrowseContext()
			{
				ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
				BrowseDirection = BrowseDirection.Forward,
				IncludeSubtypes = true,
				MaxReferencesToReturn = 0,
				NodeClassMask = 0,
				ResultMask = (uint)BrowseResultMask.All
			};

			IAsyncResult result = BeginBrowse(nodeToBrowse, browseContext, null, null, null);
			return EndBrowse(result, out continuationPoint);
		}

		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndBrowse method.</returns>
		public IAsyncResult BeginBrowse(
			NodeId nodeToBrowse,
			AsyncCallback callback,
			Object userData)
		{
			var browseContext = new BrowseContext()
			{
				ReferenceTypeId = ReferenceTypeIds.HierarchicalReferences,
				BrowseDirection = BrowseDirection.Forward,
				IncludeSubtypes = true,
				MaxReferencesToReturn = 0,
				NodeClassMask = 0,
				ResultMask = (uint)BrowseResultMask.All
			};

			return BeginBrowse(nodeToBrowse, browseContext, null, callback, userData);
		}

		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="browseContext">The context for the browse operation.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndBrowse method.</returns>
		public IAsyncResult BeginBrowse(
			NodeId nodeToBrowse,
			BrowseContext browseContext,
			AsyncCallback callback,
			Object userData)
		{
			return BeginBrowse(nodeToBrowse, browseContext, null, callback, userData);
		}
		
		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodeToBrowse">The node to browse.</param>
		/// <param name="browseContext">The context for the browse operation.</param>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndBrowse method.</returns>
		public IAsyncResult BeginBrowse(
			NodeId          nodeToBrowse,
			BrowseContext   browseContext,
			RequestSettings settings,
			AsyncCallback   callback,
			Object userData)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.BeginBrowse(SessionId={0})", m_sessionId);
            }

			try
			{
				CheckSessionState(State.Connected);

				RequestHeader requestHeader = GetRequestHeader(settings);

				// A null context falls back to a default-constructed BrowseContext, so that its
				// properties can be read below.
				if (browseContext == null)
				{
					browseContext = new BrowseContext();
				}

				BrowseAsyncResult async = new BrowseAsyncResult(callback, userData, (int)requestHeader.TimeoutHint)
				{
					Session = m_session,
					RequestSettings = (settings == null) ? DefaultRequestSettings : settings,
				};

				// build array of nodes to browse.
				BrowseDescriptionCollection nodesToBrowse = async.NodesToBrowse = new BrowseDescriptionCollection();

				// MaxReferencesToReturn and View are not set here, because they go on the request
				// itself.
				nodesToBrowse.Add(new BrowseDescription()
				{
					NodeId = nodeToBrowse,
					BrowseDirection = browseContext.BrowseDirection,
					ReferenceTypeId = browseContext.ReferenceTypeId,
					IncludeSubtypes = browseContext.IncludeSubtypes,
					NodeClassMask = browseContext.NodeClassMask,
					ResultMask = browseContext.ResultMask
				});

				// start the request.
				async.Session.BeginBrowse(
					requestHeader,
					browseContext.View,
					browseContext.MaxReferencesToReturn,
					nodesToBrowse,
                    OnBrowseComplete,
					async);

				return async;
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.BeginBrowse");
                }
			}
		}

		/// <summary>
		/// Finishes an asynchronous browse operation.
		/// </summary>
		/// <param name="result">The result of the operation.</param>
		/// <param name="continuationPoint">A opaque token which is attached to the result.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<ReferenceDescription> EndBrowse(IAsyncResult result, out byte[] continuationPoint)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.EndBrowse(SessionId={0})", m_sessionId);
            }

			try
			{
				AsyncResultBase.WaitForComplete(result);

				// The cast assumes the result came from BeginBrowse or BeginBrowseNext. Both
				// complete the same BrowseAsyncResult type.
				var async = (BrowseAsyncResult)result;

				// This is the continuation point for the next page. Pass it to BrowseNext to
				// continue.
				continuationPoint = async.Result.ContinuationPoint;

				return async.Result.References;
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.EndBrowse");
                }
			}
		}

		/// <summary>
		/// Finishes an asynchronous browse operation.
		/// </summary>
		/// <param name="result">The result of the operation.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		private BrowseResult EndBrowse(IAsyncResult result)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.EndBrowse(SessionId={0})", m_sessionId);
            }

			try
			{
				AsyncResultBase.WaitForComplete(result);

				// This returns the raw BrowseResult, continuation point included, rather than
				// splitting it into references and an out parameter.
				return ((BrowseAsyncResult)result).Result;
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.EndBrowse");
                }
			}
		}

		/// <summary>
		/// Continues an asynchronous browse operation.
		/// </summary>
		/// <param name="continuationPoint">A continuation point provided by the server.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<ReferenceDescription> BrowseNext(ref byte[] continuationPoint)
		{
			// The ref parameter is overwritten with the continuation point the server returns.
			// Callers can loop until that value indicates no more pages.
			IAsyncResult result = BeginBrowseNext(continuationPoint, null, null, null);
			return EndBrowse(result, out continuationPoint);
		}

		/// <summary>
		/// Continues an asynchronous browse operation.
		/// </summary>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		/// <param name="continuationPoint">A continuation point provided by the server.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<ReferenceDescription> BrowseNext(RequestSettings settings, ref byte[] continuationPoint)
		{
			IAsyncResult result = BeginBrowseNext(continuationPoint, settings, null, null);
			return EndBrowse(result, out continuationPoint);
		}
		
		/// <summary>
		/// Continues an asynchronous browse operation.
		/// </summary>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndBrowse method.</returns>
		public IAsyncResult BeginBrowseNext(
			byte[] continuationPoint,
			AsyncCallback callback,
			Object userData)
		{
			return BeginBrowseNext(continuationPoint, null, callback, userData);
		}
		
		/// <summary>
		/// Continues an asynchronous browse operation.
		/// </summary>
		/// <param name="continuationPoint">The continuation point.</param>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndBrowse method.</returns>
		public IAsyncResult BeginBrowseNext(
			byte[]          continuationPoint,
			RequestSettings settings,
			AsyncCallback   callback,
			Object userData)
		{
			if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
			{
                TraceBase<TraceClientModuleInfo>.InterfaceCall("=> Session.BeginBrowseNext(SessionId={0})", m_sessionId);
            }

			try
			{
				CheckSessionState(State.Connected);

				RequestHeader requestHeader = GetRequestHeader(settings);

				BrowseAsyncResult async = new BrowseAsyncResult(callback, userData, (int)requestHeader.TimeoutHint)
				{
					Session = m_session,
					RequestSettings = (settings == null) ? DefaultRequestSettings : settings,
				};

				// build array of nodes to browse.
				ByteStringCollection continuationPoints = async.ContinuationPoints = new ByteStringCollection();

				// One continuation point yields one result.
				continuationPoints.Add(continuationPoint);

				// start the request.
				async.Session.BeginBrowseNext(
					requestHeader,
					false,
					continuationPoints,
                    OnBrowseNextComplete,
					async);

				return async;
			}
			finally
			{
				if (TraceBase<TraceClientModuleInfo>.IncludeInterfaceCall)
				{
                    TraceBase<TraceClientModuleInfo>.InterfaceCall("<= Session.BeginBrowseNext");
                }
			}
		}

		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodesToBrowse">The nodes to browse.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<List<ReferenceDescription>> BrowseList(List<BrowseDescription> nodesToBrowse)
		{
			// A maxReferencesPerBrowse of 0 with a null view and null settings uses the server's
			// limits and the default settings.
			IAsyncResult result = BeginBrowseList(null, nodesToBrowse, 0, null, null, null);
			return EndBrowseList(result);
		}

		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="view">The view to use for the browse.</param>
		/// <param name="nodesToBrowse">The nodes to browse.</param>
		/// <param name="maxReferencesPerBrowse">The maximum number of references per browse.</param>
		/// <param name="settings">The settings to use when sending the request to the server.</param>
		/// <returns>
		/// Returns the references that match the filter criteria.
		/// </returns>
		public List<List<ReferenceDescription>> BrowseList(
			ViewDescription view,
			List<BrowseDescription> nodesToBrowse,
			uint maxReferencesPerBrowse,
			RequestSettings settings)
		{
			IAsyncResult result = BeginBrowseList(view, nodesToBrowse, maxReferencesPerBrowse, settings, null, null);
			return EndBrowseList(result);
		}
		
		/// <summary>
		/// Browses the address space for references of interest.
		/// </summary>
		/// <param name="nodesToBrowse">The nodes to browse.</param>
		/// <param name="callback">An <see cref="AsyncCallback"/> to be called when the operation completes.</param>
		/// <param name="userData">User data to store with the async result.</param>
		/// <returns>An IAsyncResult object which is later passed to the EndBrowseList method.</returns>
		public IAsyncResult BeginBrowseList(
			List<BrowseDescription> nodesToBrowse,
			AsyncCallback           callback,
			Object userData)
		{
			return BeginBrowseList(null, nodesToBrowse, 0, null, callback, userData);
		}
		#endregion
	}
}
