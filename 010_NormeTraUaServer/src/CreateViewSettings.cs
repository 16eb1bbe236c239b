using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaView in the address space.
    /// </summary>
    public class CreateViewSettings : CreateInstanceSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateViewSettings()
        {
            // The ViewAttributes instance is shared between Settings and the base class.
            Settings.Attributes = base.Attributes = new ViewAttributes();
        }

        #region Public Properties
        /// <summary>
        /// Indicates that the view does not contain loops.
        /// </summary>
        public bool ContainsNoLoops
        {
            get
            {
                // With the bit clear, the getter reports false.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.ContainsNoLoops) != 0)
                {
                    return Attributes.ContainsNoLoops;
                }

                return false;
            }

            set
            {
                // Only true sets the ContainsNoLoops bit; false clears it, so false and
                // "unspecified" cannot be told apart.
                if (value)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.ContainsNoLoops;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.ContainsNoLoops;
                }

                Attributes.ContainsNoLoops = value;
            }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new ViewAttributes Attributes => (ViewAttributes)base.Attributes;

        #endregion
    }
}
