/*
 * Models a PubSub diagnostics counter whose reported Value is a raw running count minus a
 * baseline. The raw count is set from outside or incremented. Reset either moves the baseline up
 * to the raw count or zeroes both. Each of these operations recomputes Value.
 */
using System;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    #region PubSubDiagnosticsCounterModel Class
    /// <summary>
    /// A counter for Pub/Sub diagnostics.
    /// </summary>
    [UaTypeDefinition(NodeId = (uint)NormeTra.UaBase.VariableTypes.PubSubDiagnosticsCounterType, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class PubSubDiagnosticsCounterModel : BaseDataVariableModel
    {
        #region Private Fields
        /// <summary>
        /// m_rawValue is the running total, and m_lastRawValue is its value at the last reset.
        /// Value is always recomputed as their uint difference.
        /// </summary>
        private uint m_rawValue;
        private uint m_lastRawValue;
        #endregion

        #region Constructors
        /// <summary>
        /// Only this internal constructor sets Name; the public constructors leave it null.
        /// </summary>
        internal PubSubDiagnosticsCounterModel(string name)
        :
            this()
        {
            Name = name;
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Replaces the running total. If the new raw value is below the baseline, the uint
        /// subtraction wraps in an unchecked context: raw 3 with baseline 5 gives 4294967294.
        /// </summary>
        internal void SetRawCounterValue(uint value)
        {
            m_rawValue = value;
            UpdateValue();
        }

        /// <summary>
        /// A soft reset moves the baseline to the raw value: raw 10 gives baseline 10 and Value 0,
        /// and one Increment then gives Value 1. A hard reset zeroes the raw count first, so both
        /// become 0.
        /// </summary>
        internal void Reset(bool hard = false)
        {
            if (hard)
            {
                m_rawValue = 0u;
            }
            m_lastRawValue = m_rawValue;
            UpdateValue();
        }

        internal void Increment()
        {
            // In an unchecked context, incrementing at uint.MaxValue wraps to 0.
            m_rawValue++;
            UpdateValue();
        }

        private void UpdateValue()
        {
            Value = m_rawValue - m_lastRawValue;
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes an instance with the default values.
        /// </summary>
        public PubSubDiagnosticsCounterModel()
        :
            this(default, null)
        {}

        /// <summary>
        /// Initializes the node from a template.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="dummy">Dummy variable to resolve constructor clashes.</param>
        public PubSubDiagnosticsCounterModel(PubSubDiagnosticsCounterModel template, DummyArgument dummy = null) : base(template, null)
        {
            // Copies the descriptive properties, and TimeFirstChange only when the template has
            // one. The raw count and baseline start at zero, and Name is not copied.
            if (template != null)
            {
                Active = template.Active;
                Classification = template.Classification;
                DiagnosticsLevel = template.DiagnosticsLevel;
                if (template.TimeFirstChange.HasValue)
                {
                    TimeFirstChange = template.TimeFirstChange;
                }
            }
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// The name of the counter.
        /// </summary>
        public string Name { get; }
        #endregion

        #region Public Fields
        /// <summary/>
        [UaInstanceDeclaration(IsValue = true, NamespaceUri = "http://opcfoundation.org/UA/")]
        public uint Value
        {
            get
            {
                // An unset base value reads as 0. Otherwise the cast unboxes and requires
                // base.Value to hold a uint.
                if (base.Value == null)
                {
                    return 0u;
                }
                return (uint)base.Value;
            }

            set
            {
                base.Value = value;
            }
        }
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public bool Active
        {
            get
            {
                return m_Active;
            }

            set
            {
                SetField(ref m_Active, value, nameof(Active));
            }
        }
        private bool m_Active;
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public PubSubDiagnosticsCounterClassification Classification
        {
            get
            {
                return m_Classification;
            }

            set
            {
                SetField(ref m_Classification, value, nameof(Classification));
            }
        }
        private PubSubDiagnosticsCounterClassification m_Classification;
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public DiagnosticsLevel DiagnosticsLevel
        {
            get
            {
                return m_DiagnosticsLevel;
            }

            set
            {
                SetField(ref m_DiagnosticsLevel, value, nameof(DiagnosticsLevel));
            }
        }
        private DiagnosticsLevel m_DiagnosticsLevel;
        
        /// <summary/>
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public DateTime? TimeFirstChange
        {
            get
            {
                return m_TimeFirstChange;
            }

            set
            {
                SetField(ref m_TimeFirstChange, value, nameof(TimeFirstChange));
            }
        }
        private DateTime? m_TimeFirstChange;
        #endregion
    }
    #endregion
}
