/*
 * Holds one mirrored field as a variable, identified by the parent path plus the field name, and
 * stores incoming data values after checking them against the field's declared data type and value
 * rank. The namespace and type tables that this check needs are captured when the model is
 * activated with a request context.
 */
namespace NormeTra.UaServer
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using NormeTra.UaBase;

    public class SubscribedDataSetMirrorVariableModel : BaseDataVariableModel, IActivatableModel
    {
        #region Private Fields
        private readonly string[] m_fullPath;
        private NamespaceTable m_namespaceUris;
        private ITypeTable m_typeTable;
        #endregion

        #region Public Properties
        public FieldMetaData FieldMetaData { get; }

        internal IEnumerable<string> FullPath => m_fullPath;

        public RolePermissionTypeCollection RolePermissions { get; internal set; }
        #endregion

        internal SubscribedDataSetMirrorVariableModel(string[] parentPath, FieldMetaData fieldMetaData, RolePermissionTypeCollection rolePermissions)
        {
            if (parentPath == null) throw new ArgumentNullException(nameof(parentPath));
            if (fieldMetaData == null) throw new ArgumentNullException(nameof(fieldMetaData));

            FieldMetaData = fieldMetaData;
            // Example: parent path ["ds"] and field "Temp" give ["ds","Temp"].
            m_fullPath = new List<string>(parentPath) { fieldMetaData.Name }.ToArray();
            RolePermissions = rolePermissions;
        }

        /// <summary>
        /// A bad status clears the value and keeps that status. A non-bad value whose type does not
        /// match FieldMetaData clears the value with BadTypeMismatch; otherwise both the value and
        /// its status are stored.
        /// </summary>
        internal void SetDataValue(DataValue value)
        {
            if (value.StatusCode.IsBad())
            {
                SetStatusCode("Value", value.StatusCode);
                Value = null;
            }
            else
            {
                if (TypeUtils.IsInstanceOfDataType(value.WrappedValue, FieldMetaData.DataType, FieldMetaData.ValueRank, m_namespaceUris, m_typeTable) == null)
                {
                    SetStatusCode("Value", StatusCodes.BadTypeMismatch);
                    Value = null;
                }
                else
                {
                    SetStatusCode("Value", value.StatusCode);
                    Value = value.Value;
                }
            }
        }

        /// <summary>
        /// Stores the namespace and type tables that SetDataValue's type check uses.
        /// </summary>
        public void ActivateModel(RequestContext context)
        {
            m_namespaceUris = context.NamespaceUris;
            m_typeTable = context.TypeTable;
        }

        public void DeactivateModel()
        {
        }
    }
}
