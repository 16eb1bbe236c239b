using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaDataType in the address space.
    /// </summary>
    public class CreateDataTypeSettings : CreateTypeSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateDataTypeSettings()
        {
            // The DataTypeAttributes instance is shared between Settings and the base class.
            Settings.Attributes = base.Attributes = new DataTypeAttributes();
        }

        #region Public Properties
        /// <summary>
        /// Whether the data type is known to be abstract.
        /// </summary>
        public bool IsAbstract
        {
            get
            {
                // With the IsAbstract bit clear, the getter reports false.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.IsAbstract) != 0)
                {
                    return Attributes.IsAbstract;
                }

                return false;
            }

            set
            {
                // Any assignment sets the bit, so an explicit false is recorded as specified.
                Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.IsAbstract;
                Attributes.IsAbstract = value;
            }
        }

        /// <summary>
        /// The definition of the data type.
        /// </summary>
        /// <remarks>
        /// Supplying this property is optional. If not specified the definition must be
        /// browseable from the NodeID specified for this node.
        /// </remarks>
        public IDataTypeDefinitionSettings DataTypeDefinition
        {
            get
            {
                // The definition is kept in a field of this class, not in the attributes object;
                // only the specified bit is kept in the attributes.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.DataTypeDefinition) != 0)
                {
                    if (m_dataTypeDefinition != null)
                    {
                        return m_dataTypeDefinition;
                    }
                }

                return null;
            }

            set
            {
                // Assigning null clears the DataTypeDefinition bit, so the getter then returns
                // null.
                if (value != null)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.DataTypeDefinition;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.DataTypeDefinition;
                }

                m_dataTypeDefinition = value;
            }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new DataTypeAttributes Attributes => (DataTypeAttributes)base.Attributes;
        #endregion

        #region Private Fields
        /// <summary>
        /// This field holds the definition that DataTypeDefinition hands out; it is not part of the
        /// attributes object.
        /// </summary>
        private IDataTypeDefinitionSettings m_dataTypeDefinition;
        #endregion
    }
}
