using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// A base class used to create a type node in the address space.
    /// </summary>
    public class CreateTypeSettings : CreateNodeSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateTypeSettings()
        {
            // Type nodes hang under their supertype through HasSubtype by default.
            ReferenceTypeId = ReferenceTypeIds.HasSubtype;
        }

        #region Public Properties
        /// <summary>
        /// The NodeId of the parent node. The parent node must exist in the AddressSpace.
        /// </summary>
        public NodeId SuperTypeId
        {
            // SuperTypeId is another name for ParentNodeId, so setting either one changes both.
            get { return ParentNodeId; }
            set { ParentNodeId = value; }
        }
        #endregion
    }
}
