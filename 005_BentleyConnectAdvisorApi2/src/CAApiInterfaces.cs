using System;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Bentley.Connect.Advisor.Api2
    {
    /// <summary>
    /// API return codes
    /// </summary>
    public enum ECAApiReturnCodes
        {
        /// <summary>
        /// Success
        /// </summary>
        Success = 0,
        /// <summary>
        /// Unspecified error occured
        /// </summary>
        UnspecifiedError = -1,
        }
    /// <summary>
    /// API Class Interface that provides means to access CONNECT Advisor API
    /// </summary>
    public interface ICAApi2 : IDisposable
        {
        /// <summary>
        /// Begin a non-blocking initialization of CONNECT Advisor API and records the user and product info values.
        /// </summary>
        /// <returns> Returns an integer result after verifying if the initialization was successful or not.</returns>
        /// <remarks>
        /// <para>Call BeginInitialize and FinishInitialize if you have a progress dialog and want to display progress to the user.  </para> 
        /// <para>It also checks if advisor was already initialized.</para>
        /// </remarks>
        int BeginInitialize();

        /// <summary>
        /// Finish waiting for non-blocking initialization of CONNECT Advisor API to complete and perform necessary setups if not setup already.
        /// </summary>
        /// <returns> Returns an integer result after verifying if the FinishInitialize was successful or not.</returns>
        /// <remarks>
        /// <para>Call BeginInitialize and FinishInitialize if you have a progress dialog and want to display progress to the user. </para>
        /// <para> It also checks if advisor was already initialized.</para>
        /// </remarks>
        int FinishInitialize();

        /// <summary>
        /// Allows Standard Search string that will be passed to CONNECT Advisor to be passed.
        /// </summary>
        /// <param name="searchString">String that will allow the standard search in the search text box of CONNECT Advisor</param>
        /// <returns> Returns an integer result after verifying if the Show was successful or not.</returns>
        int Show(string searchString);

        /// <summary>
        /// Save CONNECT Advisor active tab and dock location to the user registry.
        /// </summary>
        /// <returns> Returns an integer result after verifying if the SaveUserSettings was successful or not. </returns>
        int SaveUserSettings();

        /// <summary>
        /// Return the CONNECT Advisor dialog window handle or NULL if the dialog is not open.
        /// </summary>
        /// <returns> Returns an IntPtr that can be used to make the CA Window modal to current window.</returns>
        /// <remarks>Wrapper classes like ADWin and ADMan that uses CAApi2 can return the handle to be used for their internal use.</remarks>
       /// <example>
       /// To make the Content Validation Window Modal to the current Application. 
       /// <para> Use the below code which makes use of IntPtr _windowParentHandle from Bentley.WPFCommon.Windows;</para> 
       /// <para>    Window ParentWindowHandle = Window.GetWindow(this);</para>
       /// <para>    IntPtr _windowParentHandle = new WindowInteropHelper(ParentWindowHandle).Handle;</para>
       /// <para>    _capi.ParentWindowHandle = _windowParentHandle;</para>
       /// </example>
        IntPtr GetAdvisorWindowHandle();
        /// <summary>
        ///Returns true if the CA window is active
        /// </summary>
        /// <remarks>
        ///This is very slow function since it waits for a message from the CA Receiver Thread. This can be used from another thread to know if advisor dialog is open.
        ///</remarks>
        bool IsAdvisorDialogOpen();
        /// <summary>
        /// It displays the CA Dialog and Search Live recommendations.
        ///  <para> Live recommendation result may contain FT that are not returned by Local Searching</para>
        ///  <para> FTGuids should be empty since this API is to pass HelpTopics</para>
        /// </summary>
        /// <param name="FTGuids">optional A comma-separated string. FT GUIDs should be empty</param>
        /// <param name="HelpTopics">optional A comma-separated string of help topic names as returned by GetHelpTopics</param>
        /// <returns> Returns an integer result after verifying if the DisplayLiveRecommendations was successful or not.</returns>
        /// <remarks>The caller of this API has to check the File Timestamp of PDSSearch_Responses.xml and Call this method if there is a new file.</remarks>
        int DisplayLiveRecommendations(string FTGuids, string HelpTopics);
        /// <summary>
        /// Display CA Window only if there is an Active Window
        /// </summary>
        /// <returns>Returns an integer result after verifying if the Show was successful or not.</returns>
        int ShowIfNeeded();
        /// <summary>
        /// Closes the CA Window
        /// </summary>
        /// <returns> Returns an integer result after verifying if the CloseAdvisorDialog was successful or not. </returns>
        int CloseAdvisorDialog();

        /// <summary>
        /// Returns the Valid GUIDs. Used by Recipe Connect Custom Assetstore.
        /// </summary>
        /// <returns>Returns a string containing all valid GUIDs.</returns>
       string GetValidGuidsList();
        /// <summary>
        /// Returns the Invalid GUIDs. Used by Recipe Connect Custom Assetstore.
        /// </summary>
        /// <returns>Returns a string containing all Invalid GUIDs.</returns>
       string GetInvalidGuidsList();
        /// <summary>
       /// Set the ConnectedProjectGUID
        /// </summary>
        /// <param name="projectGuid">String representation of the ConnectedProjectGUID</param>
        /// <returns>Returns an integer result of the operation</returns>
       int SetConnectedProjectGuid(string projectGuid);
       /// <summary>
       /// Checks if Connect Advisor is installed.
       /// </summary>
       bool IsAdvisorInstalled();
        }
    }
