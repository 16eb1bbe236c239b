/*
 * A double list serialized as ListOfDouble with Double items, convertible to and from arrays.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace NormeTra.UaBase
{
    [CollectionDataContract(
        Name = "ListOfDouble",
        Namespace = "http://opcfoundation.org/UA/2008/02/Types.xsd",
        ItemName = "Double")]
    public class DoubleCollection : List<double>, ICloneable
    {
        public DoubleCollection() { }

        public DoubleCollection(IEnumerable<double> values) : base(values) { }

        public DoubleCollection(int capacity) : base(capacity) { }

        public static implicit operator DoubleCollection(double[] values)
        {
            // A null array gives an empty collection, never null.
            return values != null ? new DoubleCollection(values) : new DoubleCollection();
        }

        public static explicit operator double[](DoubleCollection values)
        {
            // A null collection gives an empty array.
            return values?.ToArray() ?? Array.Empty<double>();
        }

        /// <summary>
        /// Copies the elements into a new list, so changing the clone leaves this one unchanged.
        /// </summary>
        public object Clone() => new DoubleCollection(this);
    }
}
