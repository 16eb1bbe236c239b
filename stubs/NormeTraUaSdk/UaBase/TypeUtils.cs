// Stand-in for the OPC UA SDK base's TypeUtils (deep copy of values) and the small data types
// (DecimalDataType) that 006's collections hold.
using System;
namespace NormeTra.UaBase
{
    public static partial class TypeUtils
    {
        public static readonly System.Text.Encoding UTF8 = new System.Text.UTF8Encoding(false);

        /// <summary>Deep copy: ICloneable values clone themselves, arrays element by element, others are values.</summary>
        public static object Clone(object value)
        {
            if (value == null) return null;
            if (value is Array array)
            {
                var copy = Array.CreateInstance(array.GetType().GetElementType(), array.Length);
                for (int ii = 0; ii < array.Length; ii++) copy.SetValue(Clone(array.GetValue(ii)), ii);
                return copy;
            }
            if (value is ICloneable cloneable) return cloneable.Clone();
            return value;
        }
    }

    public class DecimalDataType : ICloneable
    {
        public short Scale { get; set; }
        public byte[] Value { get; set; }
        public object Clone() => new DecimalDataType { Scale = Scale, Value = (byte[])Value?.Clone() };
    }
}
