/*
 * Pairs a visibility type with its dynamic features, both fixed by an internal constructor; the
 * features array is returned by reference, so edits to it are seen by every holder.
 */
namespace Bentley.Civil.DTM
{
    public class VisibilityResult
    {
        VisibilityType visibilityType;
        DTMDynamicFeatureInfo[] visibilityFeatures;
        internal VisibilityResult(VisibilityType visibility, DTMDynamicFeatureInfo[] features)
        {
            visibilityType = visibility;
            visibilityFeatures = features;
        }
        public VisibilityType Visibility
        {
            get
            {
                return visibilityType;
            }
        }
        public DTMDynamicFeatureInfo[] Features
        {
            get
            {
                return visibilityFeatures;
            }
        }
    }
}
