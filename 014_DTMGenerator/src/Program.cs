using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;


namespace DTMGenerator
{
    /// <summary>
    /// Interface for the COM
    /// </summary>
    #region ICOM_10

    [Guid("C13B215E-6436-414c-BDB9-D899690E7FE0")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    public interface IDTMBuilder
    {
        /// <summary>
        /// COM clients calling through IDispatch may bind to this DispId, so it must stay fixed.
        /// </summary>
        [DispId(50)]
        bool PublishDTM(string BoreholeFilePath, string LandXmlFilePath, string ProjectName, bool IsMetric);
    }

    #endregion ICOM_10

    /// <summary>
    /// Entry class for the program
    /// </summary>
    [Guid("68059291-0329-4ef2-B45F-B657212A4A42")]
    public class DTMBuilder : System.Windows.Forms.Form, IDTMBuilder
    {
        /// <summary>
        /// Returns true when the LandXML file was written; any exception is caught here, so COM
        /// callers get false rather than an error.
        /// </summary>
        public bool PublishDTM(string BoreholeFilePath, string LandXmlFilePath, string ProjectName, bool IsMetric)
        {
            this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
            bool result = false;

            Bentley.Civil.LandXml.LandXml landXml = null;
            Bentley.Civil.DTM.DTM dtm = null;
            DateTime startTimeUtc = DateTime.UtcNow;

            try
            {
                landXml = Bentley.Civil.LandXml.LandXml.GetInstance();
                dtm = Bentley.Civil.DTM.DTM.ImportFromXyzFile(BoreholeFilePath);

                dtm.Triangulate();

                landXml.ExportDTM(dtm, LandXmlFilePath, ProjectName, string.Empty, "1.0", IsMetric);

                result = true;
            }
            catch(Exception ex)
            {
                System.Console.WriteLine(ex.StackTrace);
                // Success is judged by the output file having been written during this call, not
                // by which step failed, so a file left from an earlier run yields false.
                if(System.IO.File.Exists(LandXmlFilePath) &&
                   System.IO.File.GetLastWriteTimeUtc(LandXmlFilePath) >= startTimeUtc)
                {
                    result = true;
                }
            }

            // Reached on both paths because the catch never rethrows, so the wait cursor is always
            // restored.
            this.Cursor = System.Windows.Forms.Cursors.Default;
            return result;
        }

        public DTMBuilder()
        {
        }
    }
}
