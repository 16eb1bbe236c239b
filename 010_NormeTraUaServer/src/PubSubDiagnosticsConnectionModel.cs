/*
 * Models a PubSub diagnostics object for a connection, whose LiveValues child carries one string
 * variable, ResolvedAddress. The outer class hides the base LiveValues with a property of the
 * nested type that reads and writes the same base storage through a cast. Both levels either build
 * fresh children or build them from a template, so an instance made from a template gets its own
 * child objects.
 */
#region Using Statements

using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion

namespace NormeTra.UaServer
{
    #region PubSubDiagnosticsConnectionModel Class
    /// <remarks />
    [UaTypeDefinition(NodeId = 19786U, NamespaceUri = Namespaces.Opc_Ua)]
    public class PubSubDiagnosticsConnectionModel : PubSubDiagnosticsModel
    {
        #region Private Declarations

        #endregion
        public PubSubDiagnosticsConnectionModel()
        : this(null, null)
        { }

        public PubSubDiagnosticsConnectionModel(
            PubSubDiagnosticsConnectionModel template,
            DummyArgument dummy = null)
            : base(template)
        {
            // The base constructor runs first with the template. This assignment then replaces
            // whatever LiveValues it left with the nested type.
            if (template == null)
            {
                LiveValues = new LiveValues_BaseObjectModel();
            }
            else
            {
                LiveValues = new LiveValues_BaseObjectModel(template.LiveValues);
            }
        }

        #region Instance declarations for the LiveValues variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public new LiveValues_BaseObjectModel LiveValues
        {
            get
            {
                // Explicit cast: a null base value comes back as null, but a base value of another
                // type throws InvalidCastException.
                return (LiveValues_BaseObjectModel)base.LiveValues;
            }

            set
            {
                base.LiveValues = value;
            }
        }

        #endregion


      /// <summary>
      /// A LiveValues BaseObjectModel.
      /// </summary>
      public class LiveValues_BaseObjectModel : BaseObjectModel
      {
        #region Private Declarations

        #region Instance Declarations for the ResolvedAddress
        #endregion

        #endregion
        public LiveValues_BaseObjectModel(
            LiveValues_BaseObjectModel template = null,
            DummyArgument dummy = null)
            : base(template)
        {
            // Each instance gets a new BaseDataVariableModel, built from the template's one when a
            // template exists, rather than sharing it.
            if (template == null)
            {
                ResolvedAddress = new BaseDataVariableModel<string>();
            }
            else
            {
                ResolvedAddress = new BaseDataVariableModel<string>(template.ResolvedAddress);
            }
        }

        #region Instance Declarations
        #region Instance declarations for the ResolvedAddress Variable
        /// <remarks />
        [UaInstanceDeclaration]
        public BaseDataVariableModel<string> ResolvedAddress { get; set; }
        #endregion
        #endregion
      }
    }
    #endregion
}
