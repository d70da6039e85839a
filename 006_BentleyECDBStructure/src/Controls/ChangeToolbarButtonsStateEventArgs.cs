namespace Bentley.EC.DBStructure.Controls
{
	/// <summary>
	/// Pairs each button name with a state at the same index; the two arrays are kept as passed, so
	/// lengths are not checked to match and either may be null.
	/// </summary>
	public class ChangeToolbarButtonsStateEventArgs
	{
		#region Private Members

		private string[] _buttonNames;
		private bool[] _buttonStates;

		#endregion Private Members
		
		#region Properties

		/// <summary>
		/// Gets the button names
		/// </summary>
		public string[] ButtonNames
		{
			get { return _buttonNames; }
		}

		/// <summary>
		/// Gets the button states
		/// </summary>
		public bool[] ButtonStates
		{
			get { return _buttonStates; }
		}

		#endregion Properties

		#region Constructors

		/// <summary>
		/// Creates a new object holding the specified names and states
		/// </summary>
		/// <param name="names">The button names</param>
		/// <param name="states">The states to set the buttons to</param>
		public ChangeToolbarButtonsStateEventArgs(string[] names, bool[] states)
		{
			// The caller's arrays are stored, not copied, so later changes by the caller show
			// through these properties.
			_buttonNames = names;
			_buttonStates = states;
		}

		#endregion Constructors
	}
}
