/*
 * DTM states stored as uint. Mixed (3) equals Data | Tin numerically, although the enum is not
 * marked Flags.
 */
namespace Bentley.Civil.DTM {
	public enum DtmState : uint
	{
		Mixed = 3u,
		Tin = 2u,
		Data = 1u
	}
}
