using System;
using System.Runtime.InteropServices;

namespace Zaldarix
{
	
	/// <summary>
	/// Late-bound dispatch interface. Script and COM callers bind by the DispId values below, so
	/// changing or reusing a number breaks existing callers.
	/// </summary>
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[GuidAttribute("01E67B28-5A6A-4ffc-9E98-86BCCFC588FE")] 
	public interface IWelrodexLib
	{
		[DispId(1)]
		void setClientVersion( string version );

		[DispId(2)]
		void setApplication( string app );

		/// <summary>
		/// The index selects which server address is being set.
		/// </summary>
		[DispId(3)]
		void setUrl(int index, string url);

		[DispId(4)]
		/// <summary>
		/// Pass in a request Id from URL.
		/// </summary>
		/// <param name="requestId"></param>
		void setChallengeBlock(String requestId);

		[DispId(5)]
		///<summary>
		/// Call this method to get the current error message
		/// description.
		/// </summary>
		string getMessage();

		[DispId(6)]
		///<summary>
		/// Call this method to log in.
		/// </summary>
		bool login();

		[DispId(7)]
		void logout();

		[DispId(8)]
		void reset();

		[DispId(9)]
		///<summary>
		/// Get the challenge response as a string.
		/// </summary>
		string getChallengeResponse();

		/// <summary>
		/// The array is passed by reference so COM callers can hand in a SAFEARRAY of bytes.
		/// </summary>
		[DispId(10)]
		///<summary>
		/// This method converts a byte array to a Base64 encoded string.
		/// </summary>
		String ToBase64String( ref byte[] cipherBlock);

		/// <summary>
		/// Returned as Object rather than byte[] so late-bound callers receive a variant array.
		/// </summary>
		[DispId(11)]
		///<summary>
		/// This method converts a Base64 encoded string to a byte array.
		/// </summary>
		Object FromBase64String(String base64response);

		[DispId(12)]
		///<summary>
		/// Set the license server.
		/// </summary>
		/// <param name="licenseServer"></param>
		void setLicenseServer(String licenseServer);

		/// <summary>
		/// The callback is a COM object implemented by the caller, not a .NET event.
		/// </summary>
		[DispId(13)]
		///<summary>
		/// Start notifying the status update receiver.
		/// </summary>
		void StartNotifying(IStatusUpdate regStatusUpdatedCallback);

		[DispId(14)]
		///<summary>
		/// Stop notifying the status update receiver.
		/// </summary>
		void StopNotifying();

		[DispId(15)]
		///<summary>
		/// Submit a token.
		/// </summary>
		/// <param name="token"></param>
		void submitToken(string token);

		[DispId(16)]
		int getLoginError();

		[DispId(17)]
		string getAccount();

		[DispId(18)]
		string getLogin();
	}

	/// <summary>
	/// Implemented by the caller to receive status changes passed to StartNotifying.
	/// </summary>
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[GuidAttribute("EE0E46FC-64B7-4839-92BD-211CB8349B65")]	
	public interface IStatusUpdate 
	{
		[DispId(1)]
		void StatusUpdated(int status, String msg);
	}
}
