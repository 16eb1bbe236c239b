using System;
using NormeTra.UaBase;
using System.Collections.Generic;
using System.Linq;

namespace NormeTra.UaServer
{
	/// <summary>
	/// A SubscribedDataSet that contains the variables described by ParentNodeName. 
	/// Contains a list of variables defining the DataSet fields.
	/// </summary>
	[UaAutoNodeVersionAttribute()]
	public class SubscribedDataSetMirrorVariablesModel : BaseObjectModel, System.Collections.Specialized.INotifyCollectionChanged, IEnumerable<SubscribedDataSetMirrorVariableModel>
	{
		#region Private Fields
		/// <summary>
		/// Replaced as a whole whenever the layout changes, never edited in place; index j is the
		/// field's position in the metadata.
		/// </summary>
		private List<SubscribedDataSetMirrorVariableModel> m_variables;
		private readonly string[] m_fullPath;
		private ConfigurationVersionDataType m_version;
		#endregion
		
		#region Public Properties
		/// <summary>
		/// Gets the name of the parent node.
		/// </summary>
		public string Name { get; }
		internal IEnumerable<string> FullPath => m_fullPath;
		/// <summary>
		/// Gets the permissions that the role has to access the variable.
		/// </summary>
		public RolePermissionTypeCollection RolePermissions { get; }
		#endregion

		#region Constructors
		/// <summary>
		/// Initializes a new instance of the <see cref="SubscribedDataSetMirrorVariablesModel"/> class.
		/// </summary>
		/// <param name="parentPath">The parent path.</param>
		/// <param name="configuration"></param>
		/// <param name="dataSetMetaData"></param>
		internal SubscribedDataSetMirrorVariablesModel(
			IEnumerable<string> parentPath,
			SubscribedDataSetMirrorDataType configuration,
			DataSetMetaDataType dataSetMetaData
		)
		{
			if (parentPath == null) throw new ArgumentNullException(nameof(parentPath));
			if (configuration == null) throw new ArgumentNullException(nameof(configuration));
			if (dataSetMetaData == null) throw new ArgumentNullException(nameof(dataSetMetaData));
			Name = configuration.ParentNodeName;
			// Each mirrored variable gets this path, which is the parent path with this node's
			// Name added last.
			m_fullPath = new List<string>(parentPath) { Name }.ToArray();
			RolePermissions = configuration.RolePermissions;
			SetMetaData(dataSetMetaData);
		}
		#endregion

		#region Events
		/// <summary>
		/// Occurs when the list of variables changes.
		/// </summary>
		public event System.Collections.Specialized.NotifyCollectionChangedEventHandler CollectionChanged;
		#endregion

		#region Public Methods
		/// <summary>
		/// Returns an enumerator that iterates through the collection.
		/// </summary>
		/// <returns>
		/// An enumerator that can be used to iterate through the collection.
		/// </returns>
		public IEnumerator<SubscribedDataSetMirrorVariableModel> GetEnumerator()
		{
			return m_variables.GetEnumerator();
		}

		/// <summary>
		/// Returns an enumerator that iterates through a collection.
		/// </summary>
		/// <returns>
		/// An <see cref="T:System.Collections.IEnumerator"/> object that can be used to iterate through the collection.
		/// </returns>
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return m_variables.GetEnumerator();
		}
		#endregion

		/// <summary>
		/// A key frame carries every field in layout order. If the version changed and the frame
		/// has no metadata, the whole frame is dropped and the old values stay.
		/// </summary>
		internal void OnNext(DataSetMessage.DataKeyFrame frame)
		{
			var version = frame.Version;
			var raiseCollectionChanged = false;
			if (!PubSubParameter.EqualOrDefault(version, m_version))
			{
				// if we dont have meta data we cannot construct our variable list -> return;
				if (frame.MetaData != null)
				{
					raiseCollectionChanged = SetMetaData(frame.MetaData);
				}
				else return;
			}
			// just ignore frames we dont know the layout
			if (frame.DataSetFields.Length == m_variables.Count)
			{
				// Runs only when the field count matches the list. For example, 3 fields against 4
				// variables updates nothing.
				for (int i = frame.DataSetFields.Length, j = 0; j < i; j++)
				{
					var dataValue = frame.DataSetFields[j];
					m_variables[j].SetDataValue(dataValue);
				}
			}
			// Reset is raised after the values are written, so handlers see the new list already
			// filled.
			if (raiseCollectionChanged) CollectionChanged?.Invoke(this, new System.Collections.Specialized.NotifyCollectionChangedEventArgs(
				System.Collections.Specialized.NotifyCollectionChangedAction.Reset));
		}

		internal void OnNext(DataSetMessage.DataDeltaFrame frame)
		{
			var version = frame.Version;
			var raiseCollectionChanged = false;
			// A delta frame with no version keeps the current layout.
			if (version != null && !TypeUtils.IsEqual(m_version, version))
			{
				// if we dont have meta data we cannot construct our variable list -> return;
				if (frame.MetaData != null)
				{
					raiseCollectionChanged = SetMetaData(frame.MetaData);
				}
				else return;
			}
			foreach (var deltaField in frame.DeltaFrameFields)
			{
				var value = deltaField.Value;
				var i = deltaField.Key;
				// Keys past the end of the list are skipped. For example, key 5 with 4 variables
				// is ignored.
				if (i < m_variables.Count) m_variables[i].SetDataValue(value);
			}
			if (raiseCollectionChanged) CollectionChanged?.Invoke(this, new System.Collections.Specialized.NotifyCollectionChangedEventArgs(
				System.Collections.Specialized.NotifyCollectionChangedAction.Reset));
		}

		/// <summary>
		/// Always returns true, even when the fields are unchanged. Called from the constructor
		/// before any handler can subscribe, so no Reset is raised there.
		/// </summary>
		private bool SetMetaData(DataSetMetaDataType metaData)
		{
			// Enumerators already handed out keep walking the previous list.
			m_variables = metaData.Fields
				.Select(field => new SubscribedDataSetMirrorVariableModel(m_fullPath, field, RolePermissions)).ToList();
			m_version = metaData.ConfigurationVersion;
			return true;
		}
	}
}
