/*
 * Exposes a held DTM together with a string instance identifier, both read-only.
 */
namespace Bentley.Civil.DTM {
	public interface IDTMHolder
	{
		DTM DTM
		{
			get;
		}

		string InstanceId
		{
			get;
		}
	}
}
