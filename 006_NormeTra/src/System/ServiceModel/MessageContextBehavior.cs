using System;

namespace System.ServiceModel
{
    /// <summary>
    /// Marker attribute without any function.
    /// </summary>
    public class MessageContextBehavior : Attribute
    {

    }
}
