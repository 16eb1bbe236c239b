using System;
using System.Collections.Generic;
using System.ComponentModel;
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Manages the controller for a UA variable.
    /// </summary>
    public class ModelControllerBase : IModelMapper, INotifyPropertyChanged, INotifyPropertyChangeRequested, INotifyStatusCodeInfo
    {
        #region Private Fields
        /// <summary>
        /// This table is created on first use and set back to null once the last entry is removed.
        /// </summary>
        private Dictionary<string, StatusCode> m_statusCodes;
        #endregion

        #region IModelMapper Members

        /// <summary>
        /// Gets or sets the Model Handle which is used to map the NodeManager's node model with this instance.
        /// </summary>
        public ModelHandle ModelHandle { get; set; }

        /// <summary>
        /// Gets or sets the user data which is mapped to multiple object instances.
        /// </summary>
        public object UserData { get; set; }

        /// <summary>
        /// Returns the model handle used by the Mapping model.
        /// </summary>
        /// <param name="namespaceUris">The namespace URIs of the current session.</param>
        /// <param name="instance">The instance.</param>
        public virtual ModelHandle GetModelHandle(StringTable namespaceUris, object instance)
        {
            return ModelMapper.GetModelHandle(namespaceUris, instance);
        }

        /// <summary>
        /// Gets the value for the variable.
        /// </summary>
        public virtual DataValue GetValue(IMapperContext context, ModelMapping mapping)
        {
            return ModelMapper.GetValue(context, mapping);
        }

        /// <summary>
        /// Sets the value for the variable.
        /// </summary>
        public virtual bool SetValue(IMapperContext context, ModelMapping mapping, DataValue value)
        {
            return ModelMapper.SetValue(context, mapping, value);
        }
        #endregion

        #region INotifyPropertyChanged Members

        /// <summary>
        /// An event signaled when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Triggers the PropertyChanged event.
        /// </summary>
        protected void RaisePropertyChangedEvent([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            // When no name is passed, CallerMemberName fills in the calling property's name.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        #region INotifyPropertyChangeRequested Members
        /// <summary>
        /// Triggers the PropertyChangeRequested event.
        /// </summary>
        protected void RaisePropertyChangeRequestedEvent<T>(T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            PropertyChangeRequested?.Invoke(this, new PropertyChangeRequestedEventArgs(propertyName, value));
        }


        /// <summary>
        /// An event signaled when a property change is requested.
        /// </summary>
        public event EventHandler<PropertyChangeRequestedEventArgs> PropertyChangeRequested;
        #endregion

        #region IDataValueObject Members

        /// <summary>
        /// Sets the backing field value and triggers the PropertyChanged event.
        /// </summary>
        protected bool SetField<T>(ref T field, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            // An unchanged value raises no events and returns false.
            if (!EqualityComparer<T>.Default.Equals(field, value))
            {
                // use new value supplied by application.
                T newValue = value;

                StatusCode error;

                // A handler may veto the change, replace the value, or accept it with a non-good
                // status.
                if (PropertyChangeRequested != null)
                {
                    PropertyChangeRequestedEventArgs args = new PropertyChangeRequestedEventArgs(propertyName, value);
                    PropertyChangeRequested(this, args);

                    if (args.StatusCode.IsBad())
                    {
                        // A bad status throws before the field is touched, so no PropertyChanged
                        // is raised.
                        throw new StatusException(args.StatusCode);
                    }

                    if (args.IsValueReplaced)
                    {
                        // A replacement value of the wrong type throws InvalidCastException here,
                        // before the field changes.
                        newValue = (T)args.Value;
                    }

                    // A non-bad, non-good code is kept so it can be thrown after the assignment.
                    error = args.StatusCode;
                }
                else
                {
                    error = StatusCodes.Good;
                }

                // The field is committed and PropertyChanged raised before any non-good status is
                // thrown. The caller then sees an exception even though the value was stored.
                field = newValue;

                RaisePropertyChangedEvent(propertyName);

                // raise exceptions after property has been set.
                if (error != StatusCodes.Good)
                {
                    throw new StatusException(error);
                }

                return true;
            }

            return false;
        }
        #endregion

        #region INotifyStatusCodeInfo Members

        /// <summary>
        /// Gets a value indicating whether there are any values with associated status codes.
        /// </summary>
        public bool HasStatusCodes
        {
            get { return m_statusCodes != null && m_statusCodes.Count > 0; }
        }

        /// <summary>
        /// Returns the status code if the value associated with the property is invalid.
        /// </summary>
        public StatusCode GetStatusCode(string propertyName)
        {
            // A property with no stored entry reports Good.
            if (m_statusCodes != null && m_statusCodes.TryGetValue(propertyName, out StatusCode statusCode))
            {
                return statusCode;
            }

            return StatusCodes.Good;
        }

        /// <summary>
        /// Associates a status code with a property.
        /// </summary>
        public void SetStatusCode(string propertyName, StatusCode statusCode)
        {
            // The old code is captured first, so StatusCodeChanged fires only on a real change.
            StatusCode oldCode = GetStatusCode(propertyName);

            // Good is never stored; setting it removes any entry for the property.
            if (statusCode == StatusCodes.Good)
            {
                if (m_statusCodes != null)
                {
                    m_statusCodes.Remove(propertyName);

                    if (m_statusCodes.Count == 0)
                    {
                        // Dropping the empty table keeps HasStatusCodes false.
                        m_statusCodes = null;
                    }
                }
            }
            else
            {
                if (m_statusCodes == null)
                {
                    m_statusCodes = new Dictionary<string, StatusCode>();
                }

                m_statusCodes[propertyName] = statusCode;
            }

            if (oldCode != statusCode)
            {
                // Listeners receive only the property name and read the code through
                // GetStatusCode.
                StatusCodeChanged?.Invoke(this, new StatusCodeChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// An event signaled when a status code changes.
        /// </summary>
        public event EventHandler<StatusCodeChangedEventArgs> StatusCodeChanged;
        #endregion
    }
}
