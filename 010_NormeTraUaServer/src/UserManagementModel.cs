/*
 * Exposes the server's user management object: four callable methods add, modify, remove a user or
 * change the caller's password, and a Users property mirrors the user list held by an injected
 * user manager. The constructor subscribes to the manager's UsersChanged event, and each event
 * rebuilds Users through UpdateUsers; Dispose removes that subscription. Every method first
 * refuses work with BadNotSupported when online configuration is disabled in the server settings,
 * then delegates to the user manager and closes sessions of a removed or disabled user.
 * DispatchMethod and DispatchMethodAsync pick the method by its declaration id, unpack the
 * positional Variant arguments and call either an assigned override or this instance.
 */
namespace NormeTra.UaServer
{
    using System;
    using System.Collections;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Data;
    using NormeTra.UaBase;

    /// <model targetNamespace="http://opcfoundation.org/UA/">
    [UaTypeDefinition(NodeId=24264U, NamespaceUri= "http://opcfoundation.org/UA/")]
    public class UserManagementModel : BaseObjectModel, IUserManagementMethods, IDisposable, IMethodDispatcher
    {
        /// <summary>
        /// Source of the user list read by UpdateUsers and target of every add, modify, delete and
        /// password change.
        /// </summary>
        private readonly IUserManager m_userManager;

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="UserManagementModel"/> class.
        /// </summary>
        public UserManagementModel(IUserManager userManager)
        {
            m_userManager = userManager;
            // Readers see an empty array rather than null until the first UsersChanged event or an
            // explicit UpdateUsers call fills the list.
            this.Users = new UserManagementDataType[0];
            // Keeps Users in step with the manager; the handler stays attached until Dispose
            // detaches it.
            m_userManager.UsersChanged += this.UserManager_UsersChangedEvent;
        }

        /// <summary>
        /// AddUser Method.
        /// </summary>
        public StatusCode AddUser(RequestContext context, UserManagementModel model, string UserName, string Password, UserConfigurationMask UserConfiguration, string Description)
        {
            try
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("=> UserManagementModel.AddUser");
                }

                // Checked before the manager is touched, so a disabled configuration leaves users
                // unchanged; the finally block still writes the exit trace on this early return.
                if (context.Server.Settings.UserIdentitySettings.UserManagement.DisableOnlineConfiguration)
                {
                    return StatusCodes.BadNotSupported;
                }

                // A StatusException from the manager becomes the method's status code below;
                // exceptions of any other type are not caught here and reach the caller.
                m_userManager.AddUser(UserName, Password, UserConfiguration, Description);
            }
            catch (StatusException sex)
            {
                // Unlike the other three methods, AddUser logs the failure only when info tracing
                // is enabled, but returns the status code either way.
                if (TraceServerModuleInfo.IncludeInfo)
                {
                    TraceServerModuleInfo.Error(sex, sex.Message);
                }

                return sex.StatusCode;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= UserManagementModel.AddUser");
                }
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// ChangePassword Method.
        /// </summary>
        public StatusCode ChangePassword(RequestContext context, UserManagementModel model, string OldPassword, string NewPassword)
        {
            try
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("=> UserManagementModel.ChangePassword");
                }

                if (context.Server.Settings.UserIdentitySettings.UserManagement.DisableOnlineConfiguration)
                {
                    return StatusCodes.BadNotSupported;
                }

                // The user name comes from the session's identity token, not from the arguments,
                // so a caller can change only its own password; a session without a user-name
                // token gets BadInvalidState.
                var userToken = context.Session.IdentityToken as UserNameIdentityToken;
                if (userToken == null)
                {
                    return StatusCodes.BadInvalidState;
                }

                m_userManager.ChangePassword(userToken.UserName, OldPassword, NewPassword);

                // The flag is cleared before EvaluateRoles, which receives this identity, so the
                // roles are recomputed for the current session with the password change already
                // done.
                if (context.UserIdentity.MustChangePassword)
                {
                    context.UserIdentity.MustChangePassword = false;
                    context.UserIdentity.RoleIds = context.Server.EvaluateRoles(context.Session.IdentityToken, context.UserIdentity, context.Session);
                }

            }
            catch (StatusException sex)
            {
                TraceServerModuleInfo.Error(sex, sex.Message);

                return sex.StatusCode;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= UserManagementModel.ChangePassword");
                }
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// ModifyUser Method.
        /// </summary>
        public StatusCode ModifyUser(RequestContext context, UserManagementModel model, string UserName, bool ModifyPassword, string Password, bool ModifyUserConfiguration, UserConfigurationMask UserConfiguration, bool ModifyDescription, string Description)
        {
            try
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("=> UserManagementModel.ModifyUser");
                }

                if (context.Server.Settings.UserIdentitySettings.UserManagement.DisableOnlineConfiguration)
                {
                    return StatusCodes.BadNotSupported;
                }

                // Each Modify flag tells the manager whether to apply its paired value; for
                // example ModifyPassword false leaves the password as it is, whatever Password
                // holds.
                m_userManager.ModifyUser(UserName,
                    ModifyPassword,
                    Password,
                    ModifyUserConfiguration,
                    UserConfiguration,
                    ModifyDescription,
                    Description);

                // Sessions are closed only when the configuration is actually being modified and
                // the new mask contains Disabled; a mask with Disabled but ModifyUserConfiguration
                // false closes nothing.
                if (ModifyUserConfiguration && UserConfiguration.HasFlag(UserConfigurationMask.Disabled))
                {
                    // Runs after ModifyUser returned, so if the manager throws a StatusException
                    // the sessions stay open.
                    var sessions = context.Server.SessionManager.GetSessionsOfUser(UserName);
                    context.Server.CloseSessions(sessions, "disable user");
                }
            }
            catch (StatusException sex)
            {
                TraceServerModuleInfo.Error(sex, sex.Message);

                return sex.StatusCode;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= UserManagementModel.ModifyUser");
                }
            }

            return StatusCodes.Good;
        }


        /// <summary>
        /// RemoveUser Method.
        /// </summary>
        public StatusCode RemoveUser(RequestContext context, UserManagementModel model, string UserName)
        {
            try
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("=> UserManagementModel.RemoveUser");
                }

                if (context.Server.Settings.UserIdentitySettings.UserManagement.DisableOnlineConfiguration)
                {
                    return StatusCodes.BadNotSupported;
                }

                // Blocks removing the account the caller is logged in with; sessions without a
                // user-name token skip this check.
                var userToken = context.Session.IdentityToken as UserNameIdentityToken;
                if (userToken != null && userToken.UserName == UserName)
                {
                    return StatusCodes.BadInvalidSelfReference;
                }

                // Deletion comes first; if it throws a StatusException the catch returns early and
                // the user's sessions are not closed.
                m_userManager.DeleteUser(UserName);
                var sessions = context.Server.SessionManager.GetSessionsOfUser(UserName);
                context.Server.CloseSessions(sessions, "remove user");


            }
            catch (StatusException sex)
            {
                TraceServerModuleInfo.Error(sex, sex.Message);

                return sex.StatusCode;
            }
            finally
            {
                if (TraceServerModuleInfo.IncludeProgramFlow)
                {
                    TraceServerModuleInfo.ProgramFlow("<= UserManagementModel.RemoveUser");
                }
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Called by the user manager's UsersChanged event, subscribed in the constructor.
        /// </summary>
        private void UserManager_UsersChangedEvent(object sender, EventArgs e)
        {
            this.UpdateUsers();
        }

        /// <summary>
        /// Builds a fresh array from the manager's users and assigns it whole, so Users is replaced
        /// in one step rather than edited in place.
        /// </summary>
        public void UpdateUsers()
        {
            var users = new List<UserManagementDataType>();
            foreach (var user in m_userManager.Users)
            {
                users.Add(
                    new UserManagementDataType
                    {
                        UserName = user.Username,
                        UserConfiguration = (UserConfigurationMask)(int)user.UserConfigurationMask,
                        Description = user.Description

                    });
            }

            // Assigned through the property setter, which routes the change through SetField with
            // the property name.
            Users = users.ToArray();
        }

        public void Dispose()
        {
            // Without this the manager would keep calling UpdateUsers on a disposed model.
            m_userManager.UsersChanged -= this.UserManager_UsersChangedEvent;
            // After Dispose, readers see null, not the empty array set by the constructor.
            Users = null;
        }
        #endregion
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="UserManagementModel"/> class.
        /// </summary>
        public UserManagementModel() : this((UserManagementModel)null, (DummyArgument)null) {}

        /// <summary>
        /// Initializes a new instance of the <see cref="UserManagementModel"/> class.
        /// </summary>
        /// <param name="template">An existing instance to use to assign default values.</param>
        /// <param name="dummy">An ignored parameter used only to differentiate this constructor from the default constructor.</param>
        public UserManagementModel(UserManagementModel template, DummyArgument dummy = null) : base(template, null)
        {
            // With a null template, as from the parameterless constructor, all four properties
            // keep their defaults.
            if (template != null)
            {
                // Range and LocalizedText values are cloned so the new instance does not share
                // them with the template.
                this.PasswordLength = (template.PasswordLength == null)?null:template.PasswordLength.Clone() as NormeTra.UaBase.Range;
                this.PasswordOptions = template.PasswordOptions;
                if (template.PasswordRestrictions != null) {
                    this.PasswordRestrictions = template.PasswordRestrictions.Clone() as LocalizedText;
                }
                // Array.Clone is shallow: the new array holds the same UserManagementDataType
                // objects as the template's.
                this.Users = (template.Users == null)?null:template.Users.Clone() as UserManagementDataType[];
            }
        }
        #endregion
        #region Public Properties
        private NormeTra.UaBase.Range m_PasswordLength;

        [UaInstanceDeclaration(NamespaceUri= "http://opcfoundation.org/UA/")]
        public NormeTra.UaBase.Range PasswordLength {
            get { return m_PasswordLength; }
            // Each property setter goes through SetField with the property name instead of writing
            // the field directly.
            set { this.SetField(ref m_PasswordLength, value, nameof(this.PasswordLength)); }
        }

        private PasswordOptionsMask m_PasswordOptions;

        [UaInstanceDeclaration(NamespaceUri= "http://opcfoundation.org/UA/")]
        public PasswordOptionsMask PasswordOptions {
            get { return m_PasswordOptions; }
            set { this.SetField(ref m_PasswordOptions, value, nameof(this.PasswordOptions)); }
        }

        private LocalizedText m_PasswordRestrictions;

        [UaInstanceDeclaration(NamespaceUri= "http://opcfoundation.org/UA/")]
        public LocalizedText PasswordRestrictions {
            get { return m_PasswordRestrictions; }
            set { this.SetField(ref m_PasswordRestrictions, value, nameof(this.PasswordRestrictions)); }
        }

        private UserManagementDataType[] m_Users;

        [UaInstanceDeclaration(NamespaceUri= "http://opcfoundation.org/UA/")]
        public UserManagementDataType[] Users {
            get { return m_Users; }
            set { this.SetField(ref m_Users, value, nameof(this.Users)); }
        }

        #endregion
        #region Method Dispatcher
        /// <summary>
        /// Returns the method dispatcher to use when a server receives a Call request for the instance and method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The object id.</param>
        /// <param name="methodId">The method id.</param>
        /// <returns>The method dispatcher.</returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // The same dispatcher is returned for every object and method id; the choice of method
            // happens inside DispatchMethod.
            return DispatchMethod;
        }

        /// <summary>
        /// Returns the asynchronous method dispatcher to use when a server receives a Call request for the instance and method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The object id.</param>
        /// <param name="methodId">The method id.</param>
        /// <returns>The method dispatcher.</returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Dispatches a method call to the implementation.
        /// </summary>
        /// <exception cref="StatusException">Thrown if any internal error occurs.</exception>
        /// <remarks>
        /// All exceptions should be handled by the caller.
        /// </remarks>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // check for override.
            IUserManagementMethods targetInstance = this.UserManagementMethods;

            // A UserManagementMethods override, when assigned, receives every call; otherwise this
            // instance's own methods run.
            if (targetInstance == null)
            {
                targetInstance = this;
            }

            // check for AddUser method call.
            if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_AddUser)
            {
                // Arguments are read by position: 0 user name, 1 password, 2 configuration mask, 3
                // description; null Variants become null strings and the mask is read with its
                // default as fallback.
                StatusCode result = targetInstance.AddUser(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), (inputArguments[1].IsNull)?(string)null:inputArguments[1].ToString(), inputArguments[2].GetValue<UserConfigurationMask>(default(UserConfigurationMask)), (inputArguments[3].IsNull)?(string)null:inputArguments[3].ToString());
                result.IsGood();
                return result;
            }

            // check for ChangePassword method call.
            if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_ChangePassword)
            {
                // Position 0 is the old password and 1 the new one; the user name is taken from
                // the session inside ChangePassword.
                StatusCode result = targetInstance.ChangePassword(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), (inputArguments[1].IsNull)?(string)null:inputArguments[1].ToString());
                result.IsGood();
                return result;
            }

            // check for ModifyUser method call.
            if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_ModifyUser)
            {
                // Seven positional arguments: user name, then three flag and value pairs for
                // password, configuration and description.
                StatusCode result = targetInstance.ModifyUser(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), inputArguments[1].ToBoolean(), (inputArguments[2].IsNull)?(string)null:inputArguments[2].ToString(), inputArguments[3].ToBoolean(), inputArguments[4].GetValue<UserConfigurationMask>(default(UserConfigurationMask)), inputArguments[5].ToBoolean(), (inputArguments[6].IsNull)?(string)null:inputArguments[6].ToString());
                result.IsGood();
                return result;
            }

            // check for RemoveUser method call.
            if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_RemoveUser)
            {
                StatusCode result = targetInstance.RemoveUser(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString());
                result.IsGood();
                return result;
            }
            // Reached for any declaration id not matched above; no branch writes to
            // inputArgumentResults or outputArguments.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the method dispatcher to update when a method is invoked.
        /// </summary>
        public IUserManagementMethods UserManagementMethods { get; set; }
        /// <summary>
        /// Gets or sets the asynchronous method dispatcher to update when a method is invoked asynchronously.
        /// </summary>
        public IUserManagementAsyncMethods UserManagementAsyncMethods { get; set; }

        /// <summary>
        /// Dispatches an asynchronous method call to the implementation.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <exception cref="StatusException">Thrown if any internal error occurs.</exception>
        /// <remarks>
        /// All exceptions should be handled by the caller.
        /// </remarks>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // Falls back to this instance only when it implements the async interface; otherwise
            // the cast gives null.
            IUserManagementAsyncMethods targetInstance = UserManagementAsyncMethods ?? this as IUserManagementAsyncMethods;
            // No branch fills these collections, so every result carries them empty.
            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();

            // nothing to do if there is no implementation available.
            StatusCode result;
            // Tested before the method id, so with no async implementation even an unknown method
            // yields BadNotImplemented rather than BadMethodInvalid.
            if (targetInstance == null)
            {
                result = StatusCodes.BadNotImplemented;
            }
            // check for AddUser method call.
            else if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_AddUser)
            {
                // The request's cancellation token is passed on, and ConfigureAwait(false) lets
                // the continuation run without returning to the captured context.
                result = await targetInstance.AddUserAsync(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), (inputArguments[1].IsNull)?(string)null:inputArguments[1].ToString(), inputArguments[2].GetValue<UserConfigurationMask>(default), (inputArguments[3].IsNull)?(string)null:inputArguments[3].ToString(), context.CancellationToken).ConfigureAwait(false);
            }

            // check for ChangePassword method call.
            else if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_ChangePassword)
            {
                result = await targetInstance.ChangePasswordAsync(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), (inputArguments[1].IsNull)?(string)null:inputArguments[1].ToString(), context.CancellationToken).ConfigureAwait(false);
            }

            // check for ModifyUser method call.
            else if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_ModifyUser)
            {
                result = await targetInstance.ModifyUserAsync(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), inputArguments[1].ToBoolean(), (inputArguments[2].IsNull)?(string)null:inputArguments[2].ToString(), inputArguments[3].ToBoolean(), inputArguments[4].GetValue<UserConfigurationMask>(default), inputArguments[5].ToBoolean(), (inputArguments[6].IsNull)?(string)null:inputArguments[6].ToString(), context.CancellationToken).ConfigureAwait(false);
            }

            // check for RemoveUser method call.
            else if (methodHandle.MethodDeclarationId == MethodIds.UserManagementType_RemoveUser)
            {
                result = await targetInstance.RemoveUserAsync(context, this, (inputArguments[0].IsNull)?(string)null:inputArguments[0].ToString(), context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                // An unknown method id with an implementation present returns BadMethodInvalid
                // here without calling any target.
                return new CallMethodResult()
                {
                    StatusCode = StatusCodes.BadMethodInvalid,
                    InputArgumentResults = inputArgumentResults,
                    OutputArguments = outputArguments
                };
            }
            // Wraps whatever status the async target returned, good or bad, without checking it.
            return new CallMethodResult()
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
    }
}
