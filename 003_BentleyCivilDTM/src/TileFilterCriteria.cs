/*
 * Holds settable tile-filter limits: a point cap, a divide cap, a tile length and a z tolerance,
 * with defaults filled in by the constructor.
 */
namespace Bentley.Civil.DTM
{
    public class TileFilterCriteria
    {
        int m_maxTilePoints;
        int m_maxTileDivide;
        double m_tileLength;
        double m_zTolerance;

        public double ZTolerance
        {
            get
            {
                return m_zTolerance;
            }
            set
            {
                m_zTolerance = value;
            }
        }
        public int MaxTilePoints
        {
            get
            {
                return m_maxTilePoints;
            }
            set
            {
                m_maxTilePoints = value;
            }
        }

        public int MaxTileDivide
        {
            get
            {
                return m_maxTileDivide;
            }
            set
            {
                m_maxTileDivide = value;
            }
        }

        public double TileLength
        {
            get
            {
                return m_tileLength;
            }
            set
            {
                m_tileLength = value;
            }
        }

        /// <summary>
        /// Creates a default object -> maxTilePoints = 5, maxTileDivide = 5, tileLength = 0.0, zTolerance = 0.25
        /// </summary>
        public TileFilterCriteria()
        {
            // No setter checks its range, so zero or negative caps and tolerances are stored as
            // given; the tile length starts at 0.0 rather than at a positive size.
            m_maxTilePoints = 5;
            m_maxTileDivide = 5;
            m_tileLength = 0.0;
            m_zTolerance = 0.25;
        }

    }
}
