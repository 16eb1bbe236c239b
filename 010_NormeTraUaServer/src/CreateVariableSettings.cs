/*
 * Collects the attribute values for a new variable in a VariableAttributesEx object, pairing each
 * value with a bit in its SpecifiedAttributes mask. Getters return the stored value only when its
 * bit is set, and otherwise a fixed default: Variant.Null, null, ValueRanks.Any,
 * AccessLevels.CurrentReadOrWrite, -1 or false. Most setters set the bit for a non-default value
 * and clear it when given the default, so assigning the default is the same as never assigning it.
 * Historizing and AccessLevelEx follow their own rules, noted below.
 */
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaVariable in the address space.
    /// </summary>
    public class CreateVariableSettings : CreateInstanceSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateVariableSettings()
        {
            // One attributes object is stored both as base.Attributes and as Settings.Attributes,
            // so edits made through the properties here reach Settings as well. The typed
            // Attributes accessor casts base.Attributes back to VariableAttributesEx and depends
            // on this assignment.
            Settings.Attributes = base.Attributes = new VariableAttributesEx();
        }

        #region Public Properties
        /// <summary>
        /// The NodeID of the variable's type definition.
        /// </summary>
        public NodeId TypeDefinitionId
        {
            // Reads and writes Settings directly with no SpecifiedAttributes bit, so no mask
            // records whether it was set.
            get { return Settings.TypeDefinitionId; }
            set { Settings.TypeDefinitionId = value; }
        }

        /// <summary>
        /// The value of the variable.
        /// </summary>
        public Variant Value
        {
            get
            {
                // For example, after assigning a non-null Variant the Value bit is set and this
                // returns that Variant; after assigning Variant.Null the bit is cleared and the
                // getter falls through to Variant.Null.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Value) != 0)
                {
                    return Attributes.Value;
                }

                return Variant.Null;
            }

            set
            {
                // A null Variant clears the bit but is still written into Attributes.Value, so the
                // stored field matches what the getter reports.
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
        /// The NodeId of the variable's data type.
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
        /// The value rank of the variable.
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
                // ValueRanks.Any is the unset default. Assigning it clears the bit, so a later
                // read returns Any from the fallback branch rather than from the stored field.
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
        /// The dimensions of the variable if it has an array value.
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

        /// <summary>
        /// The access level of the variable value.
        /// </summary>
        public byte AccessLevel
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.AccessLevel) != 0)
                {
                    return Attributes.AccessLevel;
                }

                return AccessLevels.CurrentReadOrWrite;
            }

            set
            {
                // CurrentReadOrWrite is treated as the default, so only other access levels are
                // marked specified. A variable given exactly CurrentReadOrWrite is recorded as if
                // AccessLevel had been left unset.
                if (value != AccessLevels.CurrentReadOrWrite)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.AccessLevel;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.AccessLevel;
                }

                Attributes.AccessLevel = value;
            }
        }

        /// <summary>
        /// The minimum sampling interval supported by the variable value.
        /// </summary>
        public double MinimumSamplingInterval
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.MinimumSamplingInterval) != 0)
                {
                    return Attributes.MinimumSamplingInterval;
                }

                return -1;
            }

            set
            {
                // -1 marks the interval as unspecified; any other value, including 0, sets the
                // bit. For example, 100 sets the bit and reads back 100, while -1 clears it and
                // reads back -1 from the fallback.
                if (value != -1)
                {
                    Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.MinimumSamplingInterval;
                }
                else
                {
                    Attributes.SpecifiedAttributes &= ~(uint)NodeAttributesMask.MinimumSamplingInterval;
                }

                Attributes.MinimumSamplingInterval = value;
            }
        }

        /// <summary>
        /// Whether the variable value is historized.
        /// </summary>
        public bool Historizing
        {
            get
            {
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Historizing) != 0)
                {
                    return Attributes.Historizing;
                }

                return false;
            }

            set
            {
                // Unlike most properties here, the bit is set for both true and false, so
                // assigning false marks Historizing as explicitly specified rather than restoring
                // the unset state.
                Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.Historizing;
                Attributes.Historizing = value;
            }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// Used to control the access level for the variable's value.
        /// </summary>
        public uint AccessLevelEx
        {
            get
            {
                // Whether this value counts as set is tracked by the AccessLevelExSet flag rather
                // than the SpecifiedAttributes mask; while that flag is false the getter reports
                // 0.
                if (Attributes.AccessLevelExSet)
                {
                    return Attributes.AccessLevelEx;
                }

                return 0;
            }

            set
            {
                Attributes.AccessLevelEx = value;
            }
        }

        /// <summary>
        /// The numeric identifier of a built-in data type.
        /// </summary>
        public uint ValueType { get; set; }

        /// <summary>
        /// The value of the variable.
        /// </summary>
        public object ValueData { get; set; }

        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new VariableAttributesEx Attributes => (VariableAttributesEx)base.Attributes;

        #endregion
    }
}
