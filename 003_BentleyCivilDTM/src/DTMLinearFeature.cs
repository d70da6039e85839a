/*
 * Wraps a native feature pointer as a DTMFeature, passing it unchanged to the base constructor.
 */
using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    public class DTMLinearFeature : DTMFeature
     {
        unsafe internal DTMLinearFeature(IBcDTMFeature* dtmLinearFeature)
            : base(dtmLinearFeature)
         {
        }
    }
}
