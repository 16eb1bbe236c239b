using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using NormeTra.UaBase;


namespace NormeTra.UaBase
{
    #region DecimalDataTypeCollection Class

	/// <remarks />
    [CollectionDataContract(Name = "ListOfDecimalDataType", Namespace = Namespaces.OpcUaXsd, ItemName = "DecimalDataType")]
	public class DecimalDataTypeCollection : List<DecimalDataType>, ICloneable
	{
		/// <summary>
		/// Initializes an empty collection.
		/// </summary>
		public DecimalDataTypeCollection() {}

		/// <summary>
		/// Initializes the collection with the specified capacity.
		/// </summary>
		public DecimalDataTypeCollection(int capacity) : base(capacity) {}

		/// <summary>
		/// Initializes the collection with the specified collection.
		/// </summary>
		public DecimalDataTypeCollection(IEnumerable<DecimalDataType> collection) : base(collection) {}
	
		/// <summary>
		/// Converts an array to a collection.
        /// </summary>
		public static implicit operator DecimalDataTypeCollection(DecimalDataType[] values)
		{
			// A null array becomes an empty collection rather than null, so callers can iterate
			// the result without a null check.
			if (values != null)
			{
				return new DecimalDataTypeCollection(values);
			}

			return new DecimalDataTypeCollection();
		}

		/// <summary>
		/// Converts a collection to an array.
		/// </summary>
		public static explicit operator DecimalDataType[](DecimalDataTypeCollection values)
		{
			// Unlike the implicit conversion, a null collection maps back to null, so a round trip
			// of null yields an empty array only one way.
			if (values != null)
			{
				return values.ToArray();
			}

			return null;
        }

        /// <summary>
        /// Creates a deep copy of the collection.
        /// </summary>
		public object Clone()
		{
            // Presizing to Count avoids regrowth while the copies are added.
            DecimalDataTypeCollection clone = new DecimalDataTypeCollection(this.Count);
			
			for (int ii = 0; ii < this.Count; ii++)
			{
				// Each element is cloned through TypeUtils so the copy shares no element instances
				// with the source.
				clone.Add((DecimalDataType)TypeUtils.Clone(this[ii]));
			}

			return clone;
		}
	}
	#endregion

}
