using System.Configuration;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
	internal class UI
	{
		/// <summary>
		/// This constant represents the app.config setting name that indicates whether the control is editable or not.
		/// </summary>
		private const string m_isEditableKey = "IsDBStructureEditable";

		/// <summary>
		/// This is a private helper method used to read the app.config value for "IsDBStructureEditable".
		/// </summary>
		/// <returns>True if EC Repository is editable. False otherwise.</returns>
		private static bool GetEditableStatus()
		{
			string value = ConfigurationManager.AppSettings[m_isEditableKey];
			bool result;

			// A missing key or text that is not "true" or "false" (case ignored) leaves editing
			// turned off.
			if (value != null && bool.TryParse(value, out result))
				return result;
			return false;
		}

		/// <summary>
		/// This property reveals whether the user control is editable or not.
		/// </summary>
		public static bool IsEditable
		{
			get { return m_isEditable; }
		}
		/// <summary>
		/// Read once when the type is first used, so config changes after that are not seen until
		/// restart.
		/// </summary>
		private static bool m_isEditable = GetEditableStatus();
	}
}
