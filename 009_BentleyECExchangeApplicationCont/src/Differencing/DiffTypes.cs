using System;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Navigation mode of the differencing tree.
    /// </summary>
    public enum DiffNavigationMode
        {
        Groups = 0,
        Hierarchy = 1,
        }

    /// <summary>
    /// Differencing status of an instance.
    /// </summary>
    [Flags]
    internal enum DiffNodeStatus
        {
        /// <summary>
        /// This is a flags enum and Equal is zero, so test it by comparing the whole value, not
        /// with a bit check. Other members can combine: Modified | DifferentByChild is 3.
        /// </summary>
        Equal = 0,
        Modified = 1,
        DifferentByChild = 2,
        New = 4,
        Deleted = 8,
        Indefinite = 16,
        None = Equal,
        Changed = Modified,
        Inserted = New,
        Added = New,
        LeftOnly = New,
        Missing = Deleted,
        RightOnly = Deleted,
        PropertyChanged = Modified,
        NoBranchChanged = DifferentByChild,
        ConnectionChanged = DifferentByChild,
        }

    /// <summary>
    /// Resolution chosen for extern validation errors.
    /// </summary>
    internal enum ErrorResolution
        {
        /// <summary>
        /// The resolution form casts its combo box index to this enum, so these values must follow
        /// the order of the combo items.
        /// </summary>
        AcceptSelection = 0,
        DeclineSelection = 1,
        }

    /// <summary>
    /// Resolution chosen for hanging relationship errors.
    /// </summary>
    internal enum HangingRelationshipErrorResolution
        {
        AcceptSelection = 0,
        DeselectRelationships = 1,
        IgnoreErrors = 2,
        }

    /// <summary>
    /// Type of line drawn next to a tree node.
    /// </summary>
    internal enum NodeLineType
        {
        None = 0,
        Straight = 1,
        WithChildren = 2,
        }

    /// <summary>
    /// Side placement of source and target values.
    /// </summary>
    public enum ValuesOrientation
        {
        SourceLeftTargetRight = 0,
        TargetLeftSourceRight = 1,
        NewOnLeftInitialOnRight = SourceLeftTargetRight,
        ValueRegardingTargetIsShown = SourceLeftTargetRight,
        }

    /// <summary>
    /// Called when an instance is committed.
    /// </summary>
    /// <param name="args">Commit arguments</param>
    internal delegate void OnCommitInstance (CommitInstanceArgs args);
    }
