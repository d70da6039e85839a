using System;
using System.Windows.Forms;

using Bentley.GeoCoordinates;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// The base class for GeoCoordinate exceptions.
    /// </summary>
    /// <param name="message">The message displayed in the exception.</param>
    public class GeoCoordinateException : ApplicationException
        {
        public GeoCoordinateException (String message) : base(message)
            {
            }

        /// <summary>
        /// An exception indicating a problem calling a ECInstance constructor.
        /// </summary>
        /// <param name="errorNum">The numeric error code.</param>
        /// <param name="keyName">The name of the ECInstance.</param>
        /// <param name="csErrorMessage">The message from ECObjects.</param>
        public class ConstructorFailure : GeoCoordinateException
            {
            int m_csErrorNum;

            /// <summary>
            /// The localized ConstructorFailure format receives keyName as {0} and csErrorMessage
            /// as {1}; errorNum is stored but not placed in the message.
            /// </summary>
            public ConstructorFailure (int errorNum, String keyName, String csErrorMessage) : base (string.Format(GeoCoordinateLocalization.GetLocalizedString("ConstructorFailure"), keyName, csErrorMessage))
                {
                m_csErrorNum = errorNum;
                }
            }
        }
        
    /// <summary>
    /// Enumeration for identifying how to convert a datum to or from WGS84
    /// </summary>
    public enum GeoDatumToWGS84Method
        {
        /// <summary>
        /// Every member has an explicit value, so the order of the list does not matter. Changing a
        /// number changes the meaning of any integer already stored or passed with the old value.
        /// </summary>
        ConvertType_GENGRID = 27,
        ConvertType_CHENYX  = 26,
        ConvertType_GEOCTR  = 25,
        ConvertType_ETRF89  = 24,
        ConvertType_DHDN    = 23,
        ConvertType_ED50    = 22,
        ConvertType_RGF93   = 21,
        ConvertType_TOKYO   = 20,
        ConvertType_CSRS    = 19,
        ConvertType_NZGD2K  = 18,
        ConvertType_GDA94   = 17,
        ConvertType_ATS77   = 16,
        ConvertType_NZGD4   = 15,
        ConvertType_AGD84   = 14,
        ConvertType_4PARM   = 13,
        ConvertType_6PARM   = 12,
        ConvertType_3PARM   = 11,
        ConvertType_AGD66   = 10,
        ConvertType_7PARM   = 9,
        ConvertType_HPGN    = 8,
        ConvertType_WGS72   = 7,
        ConvertType_WGS84   = 6,
        ConvertType_NAD83   = 5,
        ConvertType_NAD27   = 4,
        ConvertType_BURS    = 3,
        ConvertType_MREG    = 2,
        ConvertType_MOLO    = 1,
        /// <summary>
        /// Zero is default(GeoDatumToWGS84Method), so an unset field reads as ConvertType_NONE.
        /// </summary>
        ConvertType_NONE    = 0,
        }
    
    /// <summary>
    /// Indicates whether a unit is based on degrees or meters
    /// </summary>
    public enum GeoUnitBase
        {
        /// <summary>The unit is degree</summary>
        Degree = 2,
        /// <summary>The unit is meter</summary>
        Meter = 1, 
        /// <summary>The unit is neither meters nor degrees.</summary>
        None = 0
        }

    /// <summary>
    /// Indicates whether a unit is in English or Metric.
    /// </summary>
    public enum GeoUnitSystem 
        { 
        /// <summary>The unit uses Metric measurements.</summary>
        Metric = 2, 
        /// <summary>The unit uses English measurements.</summary>
        English = 1, 
        /// <summary>For degree units.</summary>
        None = 0
        }



    /// <summary>
    /// Defines the interface for a form provider. The forms it returns are shown within the call
    /// to the <see cref="ShowModal"/> method. This allows the host applications to provide
    /// flexibility in the appearance and handling of these dialogs.
    /// </summary>
    public interface IHostFormProvider
        {
        Form  GetEditPropertiesForm ();
        Form  GetShowPropertiesForm ();
        Form  GetGroupPropertiesForm ();
        /// <summary>
        /// Receives forms returned by the Get methods. EllipsoidEditingPanel disposes each form
        /// once this returns, so a form is shown only once.
        /// </summary>
        DialogResult  ShowModal (Form form);
        }

    /// <summary>
    /// EllipsoidEditingPanel uses GetEditEllipsoidForm together with the inherited ShowModal.
    /// </summary>
    public interface IHostFormProvider2 : IHostFormProvider
        {
        Form GetEditDatumsForm ();
        Form GetEditDatumForm ();
        Form GetEditEllipsoidsForm ();
        Form GetEditEllipsoidForm ();
        }

    /// <summary>
    /// Reads and saves the state of the search settings.
    /// </summary>
    public interface ISearchSettingsSaver
        {
        void  ReadState ();
        void  SaveState ();
        int[] GetColumnOrder ();
        int[] GetColumnWidths ();
        void  SaveColumnOrder (int[] columnOrder);
        void  SaveColumnWidths (int[] columnWidths);
        }
    }
