namespace Bentley.Civil.Geospatial
{
	/// <summary>
	/// A two-dimensional point of a DEM.
	/// </summary>
	public class DEMPoint
	{
		public DEMPoint()
		{
			this.x = 0.0;
			this.y = 0.0;
		}

		#region Public Access Methods

		/// <summary>
		/// The X value stored in the point, in horizontal units (e.g., feet, meters)
		/// </summary>
		public double X
		{
			get { return this.x; }
			set { this.x = value; }
		}

		/// <summary>
		/// The Y value stored in the point, in horizontal units (e.g., feet, meters)
		/// </summary>
		public double Y
		{
			get { return this.y; }
			set { this.y = value; }
		}

		/// <summary>
		/// Retrieve X (east) coordinate and Y (north) coordinate value from the DEMPoint
		/// </summary>
		/// <param name="eastValue">Receives the X (east) value</param>
		/// <param name="northValue">Receives the Y (north) value</param>
		public void GetXY(ref double eastValue, ref double northValue)
		{
			eastValue = this.x;
			northValue = this.y;
		}

		/// <summary>
		/// Set X (east) and Y (north) coordinate values for the DEMPoint
		/// </summary>
		/// <param name="eastValue">The X (east) value</param>
		/// <param name="northValue">The Y (north) value</param>
		public void SetXY(double eastValue, double northValue)
		{
			this.x = eastValue;
			this.y = northValue;
		}

		#endregion // Public Access Methods

		#region private fields and methods
		#region private fields
		private double x;
		private double y;
		#endregion // private fields
		#endregion  // private fields and methods
	}  // class DEMPoint
}
