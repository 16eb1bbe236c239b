namespace NormeTra.UaServer
{
    using NormeTra.UaBase;

    /// <summary>
    /// A strongly typed instance of the DataSetReaderMessageType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = 21104, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class DataSetReaderMessageModel : BaseObjectModel
    {
        #region Constructors, Destructor, Initialization
        /// <summary>
        /// Initializes the instance with default values.
        /// </summary>
        public DataSetReaderMessageModel() : this(null, null)
        {
        }

        /// <summary>
        /// Initializes the instance from a template.
        /// </summary>
        public DataSetReaderMessageModel(DataSetReaderMessageModel template, DummyArgument dummy = null) : base(template, null)
        {
        }
        #endregion

        /// <summary>
        /// The base type has no settings to report and returns null; a derived model has to
        /// override it to supply a value.
        /// </summary>
        internal virtual DataSetReaderMessageDataType ToDataType()
        {
            return null;
        }

        /// <summary>
        /// The base type accepts any settings and stores nothing.
        /// </summary>
        internal virtual StatusCode Update(DataSetReaderMessageDataType messageSettings)
        {
            return StatusCodes.Good;
        }
    }
}
