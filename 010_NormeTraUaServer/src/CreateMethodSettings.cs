using NormeTra.UaBase;
using System.Collections.Generic;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Settings used to create a UaMethod in the address space.
    /// </summary>
    public class CreateMethodSettings : CreateInstanceSettings
    {
        /// <summary>
        /// Initializes the object with the default values.
        /// </summary>
        public CreateMethodSettings()
        {
            // The MethodAttributes instance is shared between Settings and the base class, so the
            // property setters below update Settings directly.
            Settings.Attributes = base.Attributes = new MethodAttributes();
        }

        #region Public Properties
        /// <summary>
        /// Description of method's input arguments.
        /// </summary>
        public IList<Argument> InputArguments { get; set; }

        /// <summary>
        /// Description of method's output arguments.
        /// </summary>
        public IList<Argument> OutputArguments { get; set; }

        /// <summary>
        /// Indicates that the method is executable.
        /// </summary>
        public bool Executable
        {
            get
            {
                // With the Executable bit clear, the getter reports false.
                if ((Attributes.SpecifiedAttributes & (uint)NodeAttributesMask.Executable) != 0)
                {
                    return Attributes.Executable;
                }

                return false;
            }

            set
            {
                // Any assignment marks Executable as specified, so an explicit false is kept apart
                // from "unset".
                Attributes.SpecifiedAttributes |= (uint)NodeAttributesMask.Executable;
                Attributes.Executable = value;
            }
        }

        /// <summary>
        /// The NodeId of the method declaration used to create the method instance.
        /// </summary>
        public NodeId MethodDeclarationId
        {
            // MethodDeclarationId lives in Settings and is not one of the node attributes.
            get { return Settings.MethodDeclarationId; }
            set { Settings.MethodDeclarationId = value; }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// The attributes for the object (DO NOT USE).
        /// </summary>
        internal new MethodAttributes Attributes => (MethodAttributes)base.Attributes;

        #endregion
    }
}
