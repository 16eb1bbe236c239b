/*
 * Models the root PubSub diagnostics object, whose LiveValues child holds four ushort variables
 * for configured and operational data set readers and writers. The outer class hides the base
 * LiveValues with a typed property over the same base storage. Both levels build their children
 * either fresh or from a template. Copies made from a template get new variable objects rather
 * than references to the template's ones.
 */
#region Using Statements

using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion

namespace NormeTra.UaServer
{
    #region PubSubDiagnosticsRootModel Class
    /// <remarks />
    [UaTypeDefinition(NodeId = 19732U, NamespaceUri = Namespaces.Opc_Ua)]
    public class PubSubDiagnosticsRootModel : PubSubDiagnosticsModel
    {
        #region Private Declarations

        #endregion
        public PubSubDiagnosticsRootModel()
        : this(null, null)
        { }

        /// <summary>
        /// After base(template) has run, LiveValues is reassigned to the nested type, so the typed
        /// getter's cast holds for instances built here.
        /// </summary>
        public PubSubDiagnosticsRootModel(
            PubSubDiagnosticsRootModel template,
            DummyArgument dummy = null)
            : base(template)
        {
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
                // Null passes through the cast, but another LiveValues type placed through the
                // base property makes it throw InvalidCastException.
                return (LiveValues_BaseObjectModel)base.LiveValues;
            }

            set
            {
                // Stores into the base property, so the base class and this typed view share one
                // object.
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

        #region Instance Declarations for the ConfiguredDataSetReaders
        #endregion

        #region Instance Declarations for the ConfiguredDataSetWriters
        #endregion

        #region Instance Declarations for the OperationalDataSetReaders
        #endregion

        #region Instance Declarations for the OperationalDataSetWriters
        #endregion

        #endregion
        /// <summary>
        /// Both parameters are optional, so a bare call builds fresh children, as the outer
        /// constructor does when it has no template.
        /// </summary>
        public LiveValues_BaseObjectModel(
            LiveValues_BaseObjectModel template = null,
            DummyArgument dummy = null)
            : base(template)
        {
            if (template == null)
            {
                // Each variable holds a ushort, so values range from 0 to 65535.
                ConfiguredDataSetReaders = new BaseDataVariableModel<ushort>();
                ConfiguredDataSetWriters = new BaseDataVariableModel<ushort>();
                OperationalDataSetReaders = new BaseDataVariableModel<ushort>();
                OperationalDataSetWriters = new BaseDataVariableModel<ushort>();
            }
            else
            {
                // Each of the four reads the matching variable of the template and wraps it in a
                // new object instead of reusing the template's instance.
                ConfiguredDataSetReaders = new BaseDataVariableModel<ushort>(template.ConfiguredDataSetReaders);
                ConfiguredDataSetWriters = new BaseDataVariableModel<ushort>(template.ConfiguredDataSetWriters);
                OperationalDataSetReaders = new BaseDataVariableModel<ushort>(template.OperationalDataSetReaders);
                OperationalDataSetWriters = new BaseDataVariableModel<ushort>(template.OperationalDataSetWriters);
            }
        }

        #region Instance Declarations
        #region Instance declarations for the ConfiguredDataSetReaders Variable
        /// <remarks />
        [UaInstanceDeclaration]
        public BaseDataVariableModel<ushort> ConfiguredDataSetReaders { get; set; }
        #endregion
        #region Instance declarations for the ConfiguredDataSetWriters Variable
        /// <remarks />
        [UaInstanceDeclaration]
        public BaseDataVariableModel<ushort> ConfiguredDataSetWriters { get; set; }
        #endregion
        #region Instance declarations for the OperationalDataSetReaders Variable
        /// <remarks />
        [UaInstanceDeclaration]
        public BaseDataVariableModel<ushort> OperationalDataSetReaders { get; set; }
        #endregion
        #region Instance declarations for the OperationalDataSetWriters Variable
        /// <remarks />
        [UaInstanceDeclaration]
        public BaseDataVariableModel<ushort> OperationalDataSetWriters { get; set; }
        #endregion
        #endregion
      }
    }
    #endregion
}
