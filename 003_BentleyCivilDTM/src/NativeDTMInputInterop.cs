using TerrainEngine;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// The calls of DTM into the input (editing) side of the terrain engine. Each call that can
    /// fail returns an engine status (0 for success) for DTMException.CheckForErrorStatus.
    /// </summary>
    internal static unsafe class NativeDTMInputInterop
    {
        internal static IBcDTMInput* DTMInputCreate(IBcDTM* dtm)
        {
            return Engine.CreateInput(dtm);
        }

        internal static void DTMInputRelease(IBcDTMInput* input)
        {
            Engine.Release(input);
        }

        internal static int DTMInputAddPoints(IBcDTMInput* input, _dPoint3d* points, int count)
        {
            _dPoint3d[] added = new _dPoint3d[count];
            for (int i = 0; i < count; i++)
            {
                added[i] = points[i];
            }
            Engine.Get(input).AddPoints(added);
            return Engine.Success;
        }

        internal static int DTMInputAddFeature(IBcDTMInput* input, DTMFeatureType featureType, _dPoint3d* points, int count, long userTag, out long featureId)
        {
            featureId = 0;
            if (count < 1)
            {
                return Engine.Fail(20, "A feature needs at least one point.");
            }
            _dPoint3d[] featurePoints = new _dPoint3d[count];
            for (int i = 0; i < count; i++)
            {
                featurePoints[i] = points[i];
            }
            featureId = Engine.Get(input).AddFeature((int)featureType, featurePoints, userTag);
            return Engine.Success;
        }

        internal static int DTMInputDeleteFeatureById(IBcDTMInput* input, long id)
        {
            return Engine.Get(input).DeleteFeature(id) ? Engine.Success : Engine.Fail(21, "No feature with the id " + id + ".");
        }

        internal static int DTMInputRemoveHull(IBcDTMInput* input)
        {
            Engine.Get(input).RemoveHull();
            return Engine.Success;
        }
    }
}
