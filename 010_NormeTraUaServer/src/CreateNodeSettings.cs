/*
 * Holds the caller's settings for adding a node and its child instances. Each optional attribute
 * lives in a NodeAttributes object whose SpecifiedAttributes bit mask records which attributes
 * were actually given. CreateNodeSettings and its subclasses wrap one AddNodeSettings and forward
 * their public properties into it, while the Child*Settings classes describe single children
 * addressed by browse path. The nullable attribute properties share one pattern: a value turns the
 * attribute's mask bit on, null turns it off, and reading returns null while the bit is off.
 * GetCombinedChildrenSettings folds the three ways of describing children into one dictionary
 * keyed by path.
 */
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaServer;

/// <summary>
/// Adds AccessLevelEx to the variable attribute set. Whether it was given is tracked in a private
/// flag field, not in the SpecifiedAttributes mask.
/// </summary>
internal class VariableAttributesEx : VariableAttributes
{
    private uint m_accessLevelEx;
    private AdditionalAttribues m_additionalAttributes;

    /// <summary>
    /// Bit flags for the extra attributes that have been assigned; a bit is set on first
    /// assignment, and nothing here clears it again.
    /// </summary>
    [Flags]
    private enum AdditionalAttribues
    {
        AccessLevelEx = 1
    }

    public uint AccessLevelEx
    {
        get => m_accessLevelEx;
        set
        {
            m_accessLevelEx = value;
            // Any assignment marks the attribute as given, even 0, and it cannot be unmarked
            // afterwards.
            m_additionalAttributes |= AdditionalAttribues.AccessLevelEx;
        }
    }

    public bool AccessLevelExSet => (m_additionalAttributes & AdditionalAttribues.AccessLevelEx) != 0;
}

/// <summary>
/// Bag of everything needed to add one node; CreateNodeSettings subclasses forward their public
/// properties into a single instance of it.
/// </summary>
public class AddNodeSettings
{
    public QualifiedName BrowseName { get; set; }

    public NodeId ParentNodeId { get; set; }

    public NodeId ReferenceTypeId { get; set; }

    public NodeId TypeDefinitionId { get; set; }

    public NodeId MethodDeclarationId { get; set; }

    public NodeId RequestedNodeId { get; set; }

    public NodeAttributes Attributes { get; set; }

    public IList<string> OptionalBrowsePaths { get; set; }

    public IList<SubtypeOverride> SubtypeOverrides { get; set; }

    /// <summary>
    /// Starts as an empty list so callers can Add to it directly; it can still be replaced with
    /// null, which GetCombinedChildrenSettings skips.
    /// </summary>
    public IList<ChildInstanceSettings> ChildrenSettings { get; set; } = new List<ChildInstanceSettings>();

    public bool Persistent { get; set; }

    /// <summary>
    /// Builds one settings entry per child path from three sources in a fixed order: optional
    /// paths, then subtype overrides, then explicit ChildrenSettings. A later source overwrites an
    /// earlier entry for the same path, and null lists are skipped.
    /// </summary>
    internal Dictionary<QualifiedPath, ChildInstanceSettings> GetCombinedChildrenSettings(
        IList<string> namespaceUris)
    {
        var result = new Dictionary<QualifiedPath, ChildInstanceSettings>();

        if (OptionalBrowsePaths != null)
        {
            foreach (var optional in OptionalBrowsePaths)
            {
                var path = QualifiedPath.Parse(optional);
                // An optional path gets a default entry with no attributes specified,
                // OmitIfOptional false and no type override.
                var settings = new ChildInstanceSettings();
                result[path] = settings;
            }
        }

        if (SubtypeOverrides != null)
        {
            foreach (var subtypeOverride in SubtypeOverrides)
            {
                var path = QualifiedPath.Parse(subtypeOverride.BrowsePath);
                var settings = new ChildInstanceSettings
                {
                    TypeDefinitionId = subtypeOverride.TypeDefinitionId
                };
                // The indexer replaces any optional-path entry for the same path outright, so the
                // new entry carries only the TypeDefinitionId.
                result[path] = settings;
            }
        }

        if (ChildrenSettings != null)
        {
            foreach (var settings in ChildrenSettings)
            {
                // Builder paths are resolved against namespaceUris; the string paths above are
                // parsed without them.
                var path = settings.BrowsePath.ToQualifiedPath(namespaceUris);
                // Explicit settings are applied last and win. For example, a path P that is
                // optional, overridden and also in ChildrenSettings ends up holding only the
                // ChildrenSettings object.
                result[path] = settings;
            }
        }

        return result;
    }
}

/// <summary>
/// Immutable pair of a string browse path and the type definition for the child at that path;
/// GetCombinedChildrenSettings turns it into a ChildInstanceSettings.
/// </summary>
public readonly struct SubtypeOverride(string browsePath, NodeId typeDefinitionId)
{
    public string BrowsePath { get; } = browsePath;

    public NodeId TypeDefinitionId { get; } = typeDefinitionId;
}

/// <summary>
/// Settings for one child found by BrowsePath. Each attribute property writes into Attributes and
/// flags it in SpecifiedAttributes, so code reading the mask can tell given attributes from
/// untouched ones.
/// </summary>
public class ChildInstanceSettings
{
    /// <summary>
    /// Lets subclasses supply a NodeAttributes subtype; their Attributes casts depend on the object
    /// passed here.
    /// </summary>
    private protected ChildInstanceSettings(NodeAttributes attributes)
    {
        Attributes = attributes;
    }

    public ChildInstanceSettings() : this(new NodeAttributes())
    {
        // empty
    }

    /// <summary>
    /// Defaults to an empty builder; GetCombinedChildrenSettings converts it with ToQualifiedPath.
    /// </summary>
    public PathBuilder BrowsePath { get; set; } = new();

    public bool OmitIfOptional { get; set; }

    public NodeId TypeDefinitionId { get; set; }

    public NodeId RequestedNodeId { get; set; }

    public LocalizedText DisplayName
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 64u) != 0)
            {
                return Attributes.DisplayName;
            }

            return null;
        }
        set
        {
            // For reference-typed attributes, null clears the bit and is also stored, so the field
            // and the mask agree.
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 64u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~64u;
            }

            Attributes.DisplayName = value;
        }
    }

    public LocalizedText Description
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 32u) != 0)
            {
                return Attributes.Description;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 32u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~32u;
            }

            Attributes.Description = value;
        }
    }

    public AccessRestrictionType? AccessRestrictions
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 16777216u) != 0)
            {
                return Attributes.AccessRestrictions;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 16777216u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~16777216u;
            }

            Attributes.AccessRestrictions = value;
        }
    }

    public RolePermissionTypeCollection RolePermissions
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 8388608u) != 0)
            {
                return Attributes.RolePermissions;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 8388608u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~8388608u;
            }

            Attributes.RolePermissions = value;
        }
    }

    /// <summary>
    /// Getter-only, so the attributes object chosen in the constructor stays for the lifetime of
    /// the settings.
    /// </summary>
    internal NodeAttributes Attributes { get; }
}

/// <summary>
/// Child settings for an object; keeps its attributes in an ObjectAttributes so EventNotifier can
/// be stored.
/// </summary>
public class ChildObjectSettings : ChildInstanceSettings
{
    public ChildObjectSettings() : base(new ObjectAttributes())
    {
        // empty
    }

    public byte? EventNotifier
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 128u) != 0)
            {
                return Attributes.EventNotifier;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var notifier = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 128u;
                Attributes.EventNotifier = notifier;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~128u;
                Attributes.EventNotifier = 0;
            }
        }
    }

    /// <summary>
    /// The cast always succeeds because the constructor passed an ObjectAttributes.
    /// </summary>
    internal new ObjectAttributes Attributes => (ObjectAttributes)base.Attributes;
}

/// <summary>
/// Child settings for a variable; uses VariableAttributesEx so AccessLevelEx can travel with the
/// usual variable attributes.
/// </summary>
public class ChildVariableSettings : ChildInstanceSettings
{
    public ChildVariableSettings() : base(new VariableAttributesEx())
    {
        // empty
    }

    /// <summary>
    /// The nullable value-typed properties below reset the stored field on null: Value to
    /// Variant.Null, ValueRank to -2, AccessLevel to 3, MinimumSamplingInterval to -1 and
    /// Historizing to false. Their getters then return null, so these values are visible only
    /// through Attributes.
    /// </summary>
    public Variant? Value
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 2097152u) != 0)
            {
                return Attributes.Value;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var variant = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 2097152u;
                Attributes.Value = variant;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~2097152u;
                Attributes.Value = Variant.Null;
            }
        }
    }

    public NodeId DataType
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 16u) != 0)
            {
                return Attributes.DataType;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 16u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~16u;
            }

            Attributes.DataType = value;
        }
    }

    public int? ValueRank
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 524288u) != 0)
            {
                return Attributes.ValueRank;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var rank = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 524288u;
                Attributes.ValueRank = rank;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~524288u;
                Attributes.ValueRank = -2;
            }
        }
    }

    public UInt32Collection ArrayDimensions
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 2u) != 0)
            {
                return Attributes.ArrayDimensions;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 2u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~2u;
            }

            Attributes.ArrayDimensions = value;
        }
    }

    public byte? AccessLevel
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 1u) != 0)
            {
                return Attributes.AccessLevel;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var level = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 1u;
                Attributes.AccessLevel = level;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~1u;
                Attributes.AccessLevel = 3;
            }
        }
    }

    public double? MinimumSamplingInterval
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 4096u) != 0)
            {
                return Attributes.MinimumSamplingInterval;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var interval = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 4096u;
                Attributes.MinimumSamplingInterval = interval;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~4096u;
                Attributes.MinimumSamplingInterval = -1;
            }
        }
    }

    public bool? Historizing
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 512u) != 0)
            {
                return Attributes.Historizing;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var historizing = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 512u;
                Attributes.Historizing = historizing;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~512u;
                Attributes.Historizing = false;
            }
        }
    }

    /// <summary>
    /// Not nullable: it reads 0 until first assigned, and after any assignment it counts as given,
    /// even when set to 0.
    /// </summary>
    public uint AccessLevelEx
    {
        get
        {
            if (Attributes.AccessLevelExSet)
            {
                return Attributes.AccessLevelEx;
            }

            return 0;
        }
        set => Attributes.AccessLevelEx = value;
    }

    /// <summary>
    /// The cast always succeeds because the constructor passed a VariableAttributesEx.
    /// </summary>
    internal new VariableAttributesEx Attributes => (VariableAttributesEx)base.Attributes;
}

/// <summary>
/// Child settings for a method, adding the Executable attribute on a MethodAttributes object.
/// </summary>
public class ChildMethodSettings : ChildInstanceSettings
{
    public ChildMethodSettings() : base(new MethodAttributes())
    {
        // empty
    }

    public bool? Executable
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 256u) != 0)
            {
                return Attributes.Executable;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var executable = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 256u;
                Attributes.Executable = executable;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~256u;
                Attributes.Executable = false;
            }
        }
    }

    internal new MethodAttributes Attributes => (MethodAttributes)base.Attributes;
}

/// <summary>
/// Child settings for a view, adding ContainsNoLoops on a ViewAttributes object.
/// </summary>
public class ChildViewSettings : ChildInstanceSettings
{
    public ChildViewSettings() : base(new ViewAttributes())
    {
        // empty
    }

    public bool? ContainsNoLoops
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 8u) != 0)
            {
                return Attributes.ContainsNoLoops;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                var contains = value.GetValueOrDefault();
                Attributes.SpecifiedAttributes |= 8u;
                Attributes.ContainsNoLoops = contains;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~8u;
                Attributes.ContainsNoLoops = false;
            }
        }
    }

    internal new ViewAttributes Attributes => (ViewAttributes)base.Attributes;
}

/// <summary>
/// Base for top-level node creation settings. Identity fields are routed into the AddNodeSettings
/// made in the constructor and attribute fields into Attributes. Subclasses must assign Attributes
/// before any attribute property is used, because those properties dereference it.
/// </summary>
public abstract class CreateNodeSettings
{
    protected CreateNodeSettings()
    {
        Settings = new AddNodeSettings();
    }

    public NodeId ParentNodeId
    {
        get => Settings.ParentNodeId;
        set => Settings.ParentNodeId = value;
    }

    public NodeId ReferenceTypeId
    {
        get => Settings.ReferenceTypeId;
        set => Settings.ReferenceTypeId = value;
    }

    public NodeId RequestedNodeId
    {
        get => Settings.RequestedNodeId;
        set => Settings.RequestedNodeId = value;
    }

    public QualifiedName BrowseName
    {
        get => Settings.BrowseName;
        set => Settings.BrowseName = value;
    }

    public LocalizedText DisplayName
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 64u) != 0)
            {
                return Attributes.DisplayName;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 64u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~64u;
            }

            Attributes.DisplayName = value;
        }
    }

    public LocalizedText Description
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 32u) != 0)
            {
                return Attributes.Description;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 32u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~32u;
            }

            Attributes.Description = value;
        }
    }

    public AccessRestrictionType? AccessRestrictions
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 16777216u) != 0)
            {
                return Attributes.AccessRestrictions;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 16777216u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~16777216u;
            }

            Attributes.AccessRestrictions = value;
        }
    }

    public RolePermissionTypeCollection RolePermissions
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 8388608u) != 0)
            {
                return Attributes.RolePermissions;
            }

            return null;
        }
        set
        {
            if (value != null)
            {
                Attributes.SpecifiedAttributes |= 8388608u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~8388608u;
            }

            Attributes.RolePermissions = value;
        }
    }

    /// <summary>
    /// Kept only on this object; it is not forwarded into Settings.
    /// </summary>
    public object NodeData { get; set; }

    internal AddNodeSettings Settings { get; set; }

    /// <summary>
    /// Settable so a subclass can install its own attributes type. In CreateObjectSettings this is
    /// the same instance as Settings.Attributes, which is how values set through the properties
    /// reach AddNodeSettings.
    /// </summary>
    internal NodeAttributes Attributes { get; set; }
}

/// <summary>
/// Adds the lists that shape child instances; they are forwarded to Settings so
/// GetCombinedChildrenSettings sees them. ModellingRuleId and ParentAsOwner are held only here.
/// </summary>
public abstract class CreateInstanceSettings : CreateNodeSettings
{
    public NodeId ModellingRuleId { get; set; }

    public IList<string> OptionalBrowsePaths
    {
        get => Settings.OptionalBrowsePaths;
        set => Settings.OptionalBrowsePaths = value;
    }

    public IList<SubtypeOverride> SubtypeOverrides
    {
        get => Settings.SubtypeOverrides;
        set => Settings.SubtypeOverrides = value;
    }

    public IList<ChildInstanceSettings> ChildrenSettings
    {
        get => Settings.ChildrenSettings;
        set => Settings.ChildrenSettings = value;
    }

    public bool ParentAsOwner { get; set; }
}

public class CreateObjectSettings : CreateInstanceSettings
{
    public CreateObjectSettings()
    {
        // Runs after the base constructor has created Settings. The chained assignment makes
        // Settings.Attributes and base.Attributes one ObjectAttributes object.
        Settings.Attributes = base.Attributes = new ObjectAttributes();
    }

    public NodeId TypeDefinitionId
    {
        get => Settings.TypeDefinitionId;
        set => Settings.TypeDefinitionId = value;
    }

    /// <summary>
    /// Stored only on this object; not forwarded into Settings.
    /// </summary>
    public NodeId NotifierParent { get; set; }

    /// <summary>
    /// Not nullable: 0 clears the bit and any other value sets it, so an explicit 0 reads the same
    /// as never set. For example, 1 sets the bit and stores 1; 0 clears it and stores 0.
    /// </summary>
    public byte EventNotifier
    {
        get
        {
            if ((Attributes.SpecifiedAttributes & 128u) != 0)
            {
                return Attributes.EventNotifier;
            }

            return 0;
        }
        set
        {
            if (value != 0)
            {
                Attributes.SpecifiedAttributes |= 128u;
            }
            else
            {
                Attributes.SpecifiedAttributes &= ~128u;
            }

            Attributes.EventNotifier = value;
        }
    }

    internal new ObjectAttributes Attributes => (ObjectAttributes)base.Attributes;
}
