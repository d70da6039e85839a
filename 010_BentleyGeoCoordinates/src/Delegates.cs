using System;

namespace Bentley.GeoCoordinates
    {
    //-------------------------------------------------------------------------
    /// <summary>
    /// <param name="gcs"></param>
    /// A function that evalutes a <see cref="BaseGeoCoordinateSystem"/> and determines if that <see cref="BaseGeoCoordinateSystem"/> will
    /// be accepted or rejected.
    /// </summary>
    /// <returns>Returns true if the <see cref="BaseGeoCoordinateSystem"/> is accepted</returns>
    public delegate bool GCSFilterDelegate (BaseGeoCoordinateSystem gcs);
    
    /// <summary>
    /// <param name="percentComplete"></param>
    /// <param name="userObject"></param>
    /// A callback function used during the execution of <see cref="GeoContextSearch.Find"/> that
    /// defines the percentage of the directories scanned.
    /// </summary>
    /// <returns>Returns true if the search should continue. Return false if the search should be stopped.</returns>
    public delegate bool SearchProgressDelegate (uint percentComplete, object userObject);
    //-------------------------------------------------------------------------

    /// <summary>
    /// Delegate used to traverse the tree
    /// </summary>
    internal delegate bool MemberTraverseDelegate (string keyname, MemberTreeNode memberNode, GroupTreeNode groupNode, object userArg);
    }
