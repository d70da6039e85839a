using System;

namespace Bentley.EC.DBStructure.Controls
{
	/// <summary>
	/// The three arrays are read as parallel lists, one entry per toolbar button at the same index;
	/// nothing here keeps their lengths in step.
	/// </summary>
	public class PageChangedEventArgs
	{
		#region Private Members

		private string[] _buttonNames;
		private System.EventHandler[] _buttonClickEventHandlers;
		/// <summary>
		/// Each value indexes into the toolbar's image list, so it must fall within the number of
		/// images loaded there.
		/// </summary>
		private int[] _buttonImageIndexes;

		#endregion Private Members

		#region Properties

		/// <summary>
		/// The button names for the page being switched to
		/// </summary>
		public string[] ButtonNames
		{
			get { return _buttonNames; }
			set { _buttonNames = value; }
		}

		/// <summary>
		/// The click handlers for the buttons of the new page
		/// </summary>
		public System.EventHandler[] ClickEventHandlers
		{
			get { return _buttonClickEventHandlers; }
			set { _buttonClickEventHandlers = value; }
		}

		/// <summary>
		/// The image index for the page toolbar buttons
		/// </summary>
		public int[] ButtonImageIndexes
		{
			get { return _buttonImageIndexes; }
			set { _buttonImageIndexes = value; }
		}

		#endregion Properties
	}
}
