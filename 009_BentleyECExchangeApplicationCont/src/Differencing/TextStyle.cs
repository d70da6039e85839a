/*
 * Maps diff statuses to display styles and caches the fonts those styles need. TextStyle pairs a
 * fore color, a back color and a FontStyle, and exposes shared preset styles. The two Get
 * overloads choose a preset from either a flag-based DiffNodeStatus or a single DiffStatus value.
 * FontList turns the FontStyle of a chosen style into a real Font derived from one base font,
 * creating each variant once and reusing it, and releases the fonts it created when disposed.
 */
using System.Drawing;
using System.Collections.Generic;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    /// <summary>
    /// Color information that describes the font style
    /// </summary>
    internal class TextStyle
    {
        private Color _foreColor;
        private Color _backColor;
        private FontStyle _fontStyle;

        /// <summary>
        /// Values go through the property setters, and instances stay mutable, so changing a shared
        /// preset such as Normal changes it for every caller.
        /// </summary>
        internal TextStyle(Color foreColor, Color backColor, FontStyle fontStyle)
        {
            this.ForeColor = foreColor;
            this.BackColor = backColor;
            this.FontStyle = fontStyle;
        }

        public Color ForeColor
        {
            get { return _foreColor;}
            set{_foreColor = value;}
        }

        public Color BackColor
        {
            get{return _backColor;}
            set{_backColor = value;}
        }

        public FontStyle FontStyle
        {
            get { return _fontStyle;}
            set {_fontStyle = value;}
        }
        #region Static members

        public static TextStyle Normal
        {
            get { return _normal;}
        }

        public static TextStyle Deleted
        {
            get {return _deleted;}
        }

        public static TextStyle DeletedStatus
        {
            get {return _deletedStatus;}
        }

        public static TextStyle Modified
        {
            get { return _modified;}
        }

        public static TextStyle New
        {
            get {return _new;}
        }

        public static TextStyle Ignored
        {
            get { return _ignored;}
        }

        /// <summary>
        /// Presets are created once and all use the window background color; they differ only in
        /// fore color and font style, e.g. Deleted is red bold with strikeout while DeletedStatus
        /// is red bold without it.
        /// </summary>
        private static TextStyle _normal = new TextStyle(Color.Black, SystemColors.Window, FontStyle.Regular);
        
        private static TextStyle _deleted = new TextStyle( Color.Red, 
                                                           SystemColors.Window, 
                                                           FontStyle.Bold | FontStyle.Strikeout);

        private static TextStyle _deletedStatus = new TextStyle( Color.Red,
                                                           SystemColors.Window,
                                                           FontStyle.Bold);

        private static TextStyle _modified = new TextStyle( Color.Blue, SystemColors.Window, FontStyle.Bold);

        private static TextStyle _new = new TextStyle( Color.Green, SystemColors.Window, FontStyle.Bold);

        private static TextStyle _ignored = new TextStyle( Color.Gray, SystemColors.Window, FontStyle.Bold);

        /// <summary>
        /// Select TextStyle for property diff association with status
        /// </summary>
        /// <param name="status">diff status of property</param>
        /// <returns>TextStyle for show property diff</returns>
        public static TextStyle Get(DiffNodeStatus status)
        {
            // Flags are tested in a fixed order, so Changed wins over Inserted and Inserted over
            // Deleted: a status carrying both the Changed and Inserted bits yields Modified, and a
            // status with none of the three bits stays Normal.
            TextStyle result = Normal;
            if ((status & DiffNodeStatus.Changed) > 0)
            {
                result = Modified;
            }
            else if ((status & DiffNodeStatus.Inserted) > 0)
            {
                result = New;
            }
            else if ((status & DiffNodeStatus.Deleted) > 0)
            {
                result = Deleted;
            }

            return result;
        }

        public static TextStyle Get(Bentley.ECExchange.Differencing.DiffStatus status)
        {
            // Unlike the flag overload, this compares for exact equality, so any DiffStatus other
            // than Changed, Inserted or Deleted, such as Identical, falls back to Normal.
            TextStyle result = Normal;
            if (status == Bentley.ECExchange.Differencing.DiffStatus.Changed)
            {
                result = Modified;
            }
            else if (status == Bentley.ECExchange.Differencing.DiffStatus.Inserted)
            {
                result = New;
            }
            else if (status == Bentley.ECExchange.Differencing.DiffStatus.Deleted)
            {
                result = Deleted;
            }

            return result;
        }

        #endregion        
    }
    /// <summary>
    /// List of font. If font for some style not exists it will be created
    /// </summary>
    internal class FontList : System.IDisposable
    {
        private Font _base;
        /// <summary>
        /// Cache keyed by style; each entry is built from _base on first request and is held by
        /// this list until Dispose.
        /// </summary>
        private Dictionary<FontStyle, Font> _fonts = new Dictionary<FontStyle, Font>();

        public FontList(Font baseFont)
        {
            _base = baseFont;
        }

        public Font GetFont(FontStyle fontStyle)
        {
            // A miss creates a Font with the base font's family and size but the requested style;
            // later calls with the same style return that same object, so callers should not
            // dispose it themselves.
            if (_fonts.ContainsKey(fontStyle))
            {
                return _fonts[fontStyle];
            }
            else
            {
                Font newFont = new Font(_base, fontStyle);
                _fonts.Add(fontStyle, newFont);
                return newFont;
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            // Only fonts this list created are disposed; the base font given to the constructor is
            // not disposed here.
            foreach (Font font in _fonts.Values)
            {
                if (font != null)
                {
                    font.Dispose();
                }
            }
        }
        #endregion
    }
}
