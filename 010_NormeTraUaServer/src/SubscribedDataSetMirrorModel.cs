/*
 * Mirrors a received dataset into variables. The model owns a
 * SubscribedDataSetMirrorVariablesModel built from the configuration and metadata, exposes it as
 * its only enumerated child and replaces it wholesale on Update. Its sink hands each batch of
 * messages to a poster, and the posted callback applies the last key frame in the batch and all
 * later delta frames to the variables.
 */
namespace NormeTra.UaServer
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using NormeTra.UaBase;

    [UaAutoNodeVersion]
    [UaTypeDefinition(NodeId=15127, NamespaceUri="http://opcfoundation.org/UA/")]
    public class SubscribedDataSetMirrorModel : SubscribedDataSetModel, INotifyCollectionChanged, IEnumerable
    {
        /// <summary>
        /// Kept so Update can rebuild the variables under the same parent path.
        /// </summary>
        private readonly string[] m_parentPath;

        public SubscribedDataSetMirrorVariablesModel Variables { get; private set; }

        internal SubscribedDataSetMirrorModel(string[] parentPath, SubscribedDataSetMirrorDataType configuration, DataSetMetaDataType dataSetMetaData) : base(configuration)
        {
            m_parentPath = parentPath;
            Variables = new SubscribedDataSetMirrorVariablesModel(parentPath, configuration, dataSetMetaData);
        }

        /// <summary>
        /// Only a mirror configuration is accepted. The variables object is replaced, a Reset tells
        /// listeners to re-read the children, and the base class then applies the common update.
        /// Any other kind returns BadRequestNotAllowed without changing anything.
        /// </summary>
        internal override StatusCode Update(SubscribedDataSetDataType subscribedDataSet, DataSetMetaDataType dataSetMetaData)
        {
            switch (subscribedDataSet)
            {
                case SubscribedDataSetMirrorDataType subscribedDataSetMirror:
                    Variables = new SubscribedDataSetMirrorVariablesModel(m_parentPath, subscribedDataSetMirror, dataSetMetaData);
                    CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
                    return base.Update(subscribedDataSet, dataSetMetaData);
                default:
                    return StatusCodes.BadRequestNotAllowed;
            }
        }

        /// <summary>
        /// Rebuilds the configuration from the current variables model's name and role permissions.
        /// </summary>
        internal override SubscribedDataSetDataType ToDataType()
        {
            return new SubscribedDataSetMirrorDataType
            {
                ParentNodeName = Variables.Name,
                RolePermissions = Variables.RolePermissions
            };
        }

        /// <summary>
        /// Skips every message before the last key frame in the batch. Example: [delta, key, delta,
        /// key, delta] starts at index 3 and applies that key frame, then the final delta. With no
        /// key frame the start stays 0 and every delta is applied in order; other message kinds are
        /// ignored.
        /// </summary>
        private void OnNext(IList<DataSetMessage> messages)
        {
            // find last DataKeyFrame
            var dataKeyFrameIndex = 0;
            for (var i = messages.Count - 1; i >= 0; i--)
            {
                if (messages[i] is DataSetMessage.DataKeyFrame)
                {
                    dataKeyFrameIndex = i;
                    break;
                }
            }

            for (var i = dataKeyFrameIndex; i < messages.Count; i++)
            {
                switch (messages[i])
                {
                    case DataSetMessage.DataKeyFrame dataKeyFrame:
                        Variables.OnNext(dataKeyFrame);
                        break;
                    case DataSetMessage.DataDeltaFrame dataDeltaFrame:
                        Variables.OnNext(dataDeltaFrame);
                        break;
                }
            }
        }

        /// <summary>
        /// The roles are not used; each call returns a new sink bound to this model.
        /// </summary>
        internal override IDataSetMessageSink GetSink(NodeId[] roles)
        {
            return new Sink(this);
        }

        #region INotifyCollectionChanged
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        #endregion

        /// <inheritdoc />
        public IEnumerator GetEnumerator()
        {
            // Yields the variables model as the single child, so after Update the enumeration
            // reflects the replacement object.
            yield return Variables;
        }

        /// <summary>
        /// SubscribedDataSetMirror
        /// </summary>
        public SubscribedDataSetMirrorModel() : this((SubscribedDataSetMirrorModel)null)
        {
        }

        /// <summary>
        /// SubscribedDataSetMirror
        /// </summary>
        /// <param name="template">The browse name, DisplayName, NodeId and description are set to the values of the template.</param>
        public SubscribedDataSetMirrorModel(SubscribedDataSetMirrorModel template, DummyArgument dummy = null) : base(template)
        {
        }

        #region Sink class
        /// <summary>
        /// Only data messages are acted on; start, stop, error and dispose do nothing.
        /// </summary>
        private class Sink : IDataSetMessageSink, IDisposable
        {
            private readonly SynchronizationContextPoster m_poster;
            private readonly SubscribedDataSetMirrorModel m_model;

            public Sink(SubscribedDataSetMirrorModel model)
            {
                m_poster = SynchronizationContextPoster.Create();
                m_model = model;
            }

            public void Dispose()
            {
            }

            public void OnError(StatusCode error)
            {
            }

            public void OnNext(IList<DataSetMessage> messages)
            {
                // The batch is handed to the poster with DoOnNext as the callback instead of being
                // applied directly.
                m_poster.Post(DoOnNext, messages);
            }

            public void OnStart()
            {
            }

            public void OnStop()
            {
            }

            private void DoOnNext(object state)
            {
                var messages = (IList<DataSetMessage>)state;

                m_model.OnNext(messages);
            }
        }
        #endregion
    }
}
