// Stand-in for the maker's Bentley.Geometry library: an interval of doubles (003 only lists them; no member is called).
namespace Bentley.Geometry
{
    public struct DInterval1d
    {
    }
}
