using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaObjectType in the address space.
    /// </summary>
    public class CreateObjectTypeSettings : CreateTypeSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateObjectTypeSettings()
        {
            // The ObjectTypeAttributes instance is shared between Settings and the base class.
            Settings.Attributes = base.Attributes = new ObjectTypeAttributes();
        }

        #region Public Properties
        /// <summary>
        /// Whether the object type is known to be abstract.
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
        #endregion

        #region Internal Properties
        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new ObjectTypeAttributes Attributes => (ObjectTypeAttributes)base.Attributes;

        #endregion
    }
}
