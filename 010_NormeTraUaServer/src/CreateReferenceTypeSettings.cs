using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaReferenceType in the address space.
    /// </summary>
    public class CreateReferenceTypeSettings : CreateTypeSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateReferenceTypeSettings()
        {
            // The ReferenceTypeAttributes instance is shared between Settings and the base class.
            Settings.Attributes = base.Attributes = new ReferenceTypeAttributes();
        }

        #region Public Properties
        /// <summary>
        /// Whether the reference type is known to be abstract.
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
        /// Whether the reference is symmetric.
        /// </summary>
        public bool Symmetric
        {
            get
            {
                // With the Symmetric bit clear, the getter reports false.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Symmetric) != 0)
                {
                    return Attributes.Symmetric;
                }

                return false;
            }

            set
            {
                // Any assignment sets the bit, so an explicit false is recorded as specified.
                Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.Symmetric;
                Attributes.Symmetric = value;
            }
        }

        /// <summary>
        /// The name as viewed from the opposite side of the reference.
        /// </summary>
        public LocalizedText InverseName
        {
            get
            {
                // With the bit clear, the getter returns null.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.InverseName) != 0)
                {
                    return Attributes.InverseName;
                }

                return null;
            }

            set
            {
                // Assigning null clears the InverseName bit.
                if (value != null)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.InverseName;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.InverseName;
                }

                Attributes.InverseName = value;
            }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new ReferenceTypeAttributes Attributes => (ReferenceTypeAttributes)base.Attributes;

        #endregion
    }
}
