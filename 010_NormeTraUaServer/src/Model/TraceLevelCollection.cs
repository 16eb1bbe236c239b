namespace NormeTra.UaServer.Model;

/// <summary>
/// Defines a collection of <see cref="TraceLevel"/>s.
/// </summary>
[CollectionDataContract]
public class TraceLevelCollection : List<NormeTra.UaServer.TraceLevel>, ICloneable
{
    #region Constructors
    /// <summary>
    /// Initializes an empty collection.
    /// </summary>
    public TraceLevelCollection() { }

    /// <summary>
    /// Initializes the collection with another collection.
    /// </summary>
    /// <param name="collection"></param>
    public TraceLevelCollection(IEnumerable<NormeTra.UaServer.TraceLevel> collection) : base(collection) { }

    /// <summary>
    /// Initializes the collection with the specified capacity.
    /// </summary>
    /// <param name="capacity"></param>
    public TraceLevelCollection(int capacity) : base(capacity) { }
    #endregion

    #region Static Operators
    // Define the implicit operator.
    /// <summary>
    /// The implicit operator to construct a <see cref="TraceLevelCollection"/> from <see cref="NormeTra.UaServer.TraceLevel"/> array.
    /// </summary>
    /// <param name="values">The array of <see cref="NormeTra.UaServer.TraceLevel"/> to construct the collection from.</param>
    /// <returns>A new instance of <see cref="TraceLevelCollection"/>.</returns>
    public static implicit operator TraceLevelCollection(NormeTra.UaServer.TraceLevel[] values)
    {
        // A null array becomes an empty collection rather than null, so callers can enumerate the
        // result without a null check.
        return values != null ? new TraceLevelCollection(values) : [];
    }

    // Define the cast operator.
    /// <summary>
    /// The cast operator to cast a <see cref="TraceLevelCollection"/> to an array of <see cref="NormeTra.UaServer.TraceLevel"/>.
    /// </summary>
    /// <param name="values">The collection to cast.</param>
    /// <returns>An array of <see cref="NormeTra.UaServer.TraceLevel"/>.</returns>
    public static explicit operator NormeTra.UaServer.TraceLevel[](TraceLevelCollection values)
    {
        // Unlike the implicit conversion, a null collection maps back to null, so a round trip
        // does not preserve null versus empty.
        return values != null ? [.. values] : null;
    }
    #endregion

    #region ICloneable Methods
    /// <summary>
    /// Creates a deep copy of the collection.
    /// </summary>
    public object Clone()
    {
        // Presizing to Count avoids regrowth while copying; the clone has the same order and
        // length as the source.
        var clone = new TraceLevelCollection(Count);

        for (var ii = 0; ii < Count; ii++)
        {
            // Each element is cloned through TypeUtils.Clone rather than shared, so changes to a
            // cloned item do not affect the original.
            clone.Add((NormeTra.UaServer.TraceLevel)TypeUtils.Clone(this[ii]));
        }

        return clone;
    }
    #endregion
}
