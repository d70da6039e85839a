using System;
using Bentley.Geometry;
using Bentley.Civil.DTM;
using Bentley.Civil.DTM.Internal;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Converts linear feature delegate to feature delegate.
    /// </summary>
    internal class FeatureToLinearFeatureBrowsingDelegateConvertor
    {
        /// <summary>
        /// Wraps the caller's features delegate so it can be passed where the linear feature
        /// signature is expected.
        /// </summary>
        private FeaturesBrowsingDelegate m_delegate;

        /// <summary>
        /// Public constructor.
        /// </summary>
        /// <param name="theDelegate">Browsing delegate</param>
        public FeatureToLinearFeatureBrowsingDelegateConvertor(FeaturesBrowsingDelegate theDelegate)
        {
            m_delegate = theDelegate;
        }

        /// <summary>
        /// Delegate function.
        /// </summary>
        /// <param name="featureInfo">Linear feature information</param>
        /// <param name="tPoint">Points in linear features</param>
        /// <param name="oArg">User argument</param>
        /// <returns>Result of the wrapped delegate</returns>
        public bool Delegate(DTMFeatureInfo featureInfo, DPoint3d[] tPoint, Object oArg)
        {
            // Arguments and the return value are passed through unchanged; a true or false from
            // the wrapped delegate reaches the caller as is, and an exception it throws is not
            // caught here.
            return m_delegate(featureInfo, tPoint, oArg);
        }
    }
}
