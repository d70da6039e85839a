/*
 * Two static holders of shared RtfStyle presets. RtfStyles gives general text styles, and
 * StatusRtfStyles picks a style for a differencing status, taking its font style and colour from
 * the matching TextStyle entry. Every preset is 8 pt and left-aligned, and the static constructors
 * build each preset once on first use. The presets are shared objects, and RtfStyle.Apply and
 * Write change them: they store the target box, and Apply resets the font family to that of the
 * box's current selection font. A change made through one caller is therefore seen by every later
 * caller.
 */
using System.Drawing;
using System.Windows.Forms;
using Bentley.ECExchangeApplication.Controls.Properties;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    /// <summary>
    /// Common RTF styles
    /// </summary>
    internal abstract class RtfStyles // cannot create instance
    {
        /// <summary>
        /// The presets differ only in font style and first-line indent (10, 25 or 40). RtfStyle
        /// applies that indent only when the box is empty or its text ends with a newline.
        /// </summary>
        public static RtfStyle Normal;
        public static RtfStyle Bold;
        public static RtfStyle Idented;
        public static RtfStyle DoubleIdented;
        public static RtfStyle IdentedItalic;
        public static RtfStyle BoldIndented;

        static RtfStyles()
        {
            Normal = new RtfStyle (8.0f, FontStyle.Regular, 10, HorizontalAlignment.Left, SystemColors.WindowText);
            Bold = new RtfStyle (8.0f, FontStyle.Bold, 10, HorizontalAlignment.Left, SystemColors.WindowText);
            Idented = new RtfStyle (8.0f, FontStyle.Regular, 25, HorizontalAlignment.Left, SystemColors.WindowText);
            DoubleIdented = new RtfStyle (8.0f, FontStyle.Regular, 40, HorizontalAlignment.Left, SystemColors.WindowText);
            IdentedItalic = new RtfStyle (8.0f, FontStyle.Italic, 25, HorizontalAlignment.Left, SystemColors.WindowText);
            BoldIndented = new RtfStyle (8.0f, FontStyle.Bold, 25, HorizontalAlignment.Left, SystemColors.WindowText);
        }
    }

    /// <summary>
    /// Common differencing RTF styles
    /// </summary>
    internal abstract class StatusRtfStyles // cannot create instance
    {
        public static RtfStyle New;
        public static RtfStyle Normal;
        public static RtfStyle Deleted;
        public static RtfStyle DeletedStatus;
        public static RtfStyle Modified;

        static StatusRtfStyles()
        {
            New = new RtfStyle (8.0f, TextStyle.New.FontStyle, 10, HorizontalAlignment.Left, TextStyle.New.ForeColor);
            Normal = new RtfStyle (8.0f, TextStyle.Normal.FontStyle, 10, HorizontalAlignment.Left, TextStyle.Normal.ForeColor);
            Deleted = new RtfStyle (8.0f, TextStyle.Deleted.FontStyle, 10, HorizontalAlignment.Left, TextStyle.Deleted.ForeColor);
            DeletedStatus = new RtfStyle (8.0f, TextStyle.DeletedStatus.FontStyle, 10, HorizontalAlignment.Left, TextStyle.DeletedStatus.ForeColor);
            Modified = new RtfStyle (8.0f, TextStyle.Modified.FontStyle, 10, HorizontalAlignment.Left, TextStyle.Modified.ForeColor);
        }

        /// <summary>
        /// Retrieves a style for the DiffStatus passed
        /// </summary>
        /// <param name="status">Status code</param>
        /// <returns>Style related to the status code</returns>
        public static RtfStyle Get(DiffNodeStatus status)
        {
            // The flag tests run in a fixed order, so Modified wins over New and New wins over
            // Deleted. For example, a status with both the New and Modified bits returns Modified.
            // A status with none of the three bits returns Normal.
            if ((status & DiffNodeStatus.Modified) > 0)
                return Modified;
            if ((status & DiffNodeStatus.New) > 0)
                return New;
            if ((status & DiffNodeStatus.Deleted) > 0)
                return Deleted;
            return Normal;
        }
        /// <summary>
        /// Retrieves a style for the DiffStatus passed
        /// </summary>
        /// <param name="status">Status code</param>
        /// <param name="isPropertyStatus">true if it is a property status</param>
        /// <returns>Style related to the status code</returns>
        public static RtfStyle Get(DiffNodeStatus status, bool isPropertyStatus)
        {
            // For a property, the Deleted bit takes priority over every other bit. For example,
            // Deleted plus Modified gives DeletedStatus here, whereas the one-argument overload
            // would give Modified.
            if (isPropertyStatus && (status & DiffNodeStatus.Deleted) > 0)
                return DeletedStatus;

            return Get(status);
        }

        /// <summary>
        /// This overload matches single DiffStatus values rather than testing flags. Any value not
        /// listed below falls back to Normal.
        /// </summary>
        public static RtfStyle Get(Bentley.ECExchange.Differencing.DiffStatus status)
        {
            switch (status)
            {
                case Bentley.ECExchange.Differencing.DiffStatus.Modified:
                    return Modified;
                case Bentley.ECExchange.Differencing.DiffStatus.New:
                    return New;
                case Bentley.ECExchange.Differencing.DiffStatus.Deleted:
                    return Deleted;
                default:
                    return Normal;
            }
        }

    }
}
