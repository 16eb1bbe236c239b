/*
 * Collects default attribute values for a new variable type in a VariableTypeAttributes object,
 * recording in its SpecifiedAttributes mask which ones were given. Each getter returns the stored
 * value only when its bit is set, and otherwise a fixed default. The setters for Value, DataType,
 * ValueRank and ArrayDimensions clear the bit when handed that default, while IsAbstract sets it
 * on every assignment.
 */
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaVariableType in the address space.
    /// </summary>
    public class CreateVariableTypeSettings : CreateTypeSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateVariableTypeSettings()
        {
            // The same attributes object is assigned to both base.Attributes and
            // Settings.Attributes. The typed Attributes accessor below casts base.Attributes to
            // VariableTypeAttributes and relies on this assignment.
            Settings.Attributes = base.Attributes = new VariableTypeAttributes();
        }

        #region Public Properties
        /// <summary>
        /// Whether the variable type is known to be abstract.
        /// </summary>
        public bool IsAbstract
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.IsAbstract) != 0)
                {
                    return Attributes.IsAbstract;
                }

                return false;
            }

            set
            {
                // The bit is set for true and false alike, so IsAbstract = false is recorded as
                // specified even though the getter would report false either way.
                Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.IsAbstract;
                Attributes.IsAbstract = value;
            }
        }

        /// <summary>
        /// The default variable value for the variable type.
        /// </summary>
        public Variant Value
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Value) != 0)
                {
                    return Attributes.Value;
                }

                return Variant.Null;
            }

            set
            {
                // A null Variant clears the Value bit, so the type is created with no default
                // value specified and the getter returns Variant.Null.
                if (!value.IsNull)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.Value;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.Value;
                }

                Attributes.Value = value;
            }
        }

        /// <summary>
        /// The default data type for the variable type.
        /// </summary>
        public NodeId DataType
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.DataType) != 0)
                {
                    return Attributes.DataType;
                }

                return null;
            }

            set
            {
                // For example, assigning a data type NodeId sets the bit and the getter returns
                // it; assigning null clears the bit and the getter returns null from its fallback.
                if (value != null)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.DataType;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.DataType;
                }

                Attributes.DataType = value;
            }
        }

        /// <summary>
        /// The default value rank for the variable type.
        /// </summary>
        public int ValueRank
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.ValueRank) != 0)
                {
                    return Attributes.ValueRank;
                }

                return ValueRanks.Any;
            }

            set
            {
                // ValueRanks.Any doubles as the unset marker. Assigning it clears the bit and any
                // other rank sets it, so a type can't record Any as explicitly specified.
                if (value != ValueRanks.Any)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.ValueRank;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.ValueRank;
                }

                Attributes.ValueRank = value;
            }
        }

        /// <summary>
        /// The default array dimensions for the variable type.
        /// </summary>
        public UInt32Collection ArrayDimensions
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.ArrayDimensions) != 0)
                {
                    return Attributes.ArrayDimensions;
                }

                return null;
            }

            set
            {
                // A null collection clears the bit. An empty but non-null collection still sets
                // it, since only the null check decides.
                if (value != null)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.ArrayDimensions;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.ArrayDimensions;
                }

                Attributes.ArrayDimensions = value;
            }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new VariableTypeAttributes Attributes => (VariableTypeAttributes)base.Attributes;
        #endregion
    }
}
