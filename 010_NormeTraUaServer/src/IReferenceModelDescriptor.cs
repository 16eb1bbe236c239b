#region Using Directives

using System;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region ReferenceModelDescriptor Interface
    /// <summary>
    /// An interface than can be used to get the target for a dynamic model reference.
    /// </summary>
    internal interface IReferenceModelDescriptor : IModelDescriptor
    {
        /// <summary>
        /// Gets a value indicating whether this instance refers to the current version of the target only.
        /// </summary>
        bool AutoNodeVersion { get; }

        /// <summary>
        /// Gets value that identifies the type definition of the target of the reference.
        /// </summary>
        ExpandedNodeId TypeDefinitionId { get; }

        /// <summary>
        /// Gets value that identifies the reference type by the reference.
        /// </summary>
        ExpandedNodeId ReferenceTypeId { get; }

        /// <summary>
        /// Gets a value indicating that the reference should be an inverse reference.
        /// </summary>
        bool IsInverse { get; }

        /// <summary>
        /// Gets a value indicating whether this instance's targets can point back to its parent.
        /// </summary>
        bool IsBidirectional { get; }

        /// <summary>
        /// Gets the targets for the reference.
        /// </summary>
        object Targets { get; }

        /// <summary>
        /// Subscribes to target change notification.
        /// </summary>
        /// <param name="onNext">Action to be invoked on target change notification.</param>
        IDisposable SubscribeTargetsChanged(Action<object> onNext);
    }
    #endregion
}
