using System;
using System.Drawing;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    /// <summary>
    /// A set of character and paragraph formats applied to a RichTextBox selection before text is
    /// inserted there. Font stays null until a font property is set, and a null Font leaves the
    /// selection font unchanged in Apply.
    /// </summary>
    internal class RtfStyle
    {
        /// <summary>
        /// Current RTF object
        /// </summary>
        private RichTextBox _rtf;
        /// <summary>
        /// Style to handle paragraph alignment
        /// </summary>
        public HorizontalAlignment Alignment;
        /// <summary>
        /// Style to handle bullets in RTF
        /// </summary>
        public bool Bullet;
        /// <summary>
        /// Character offset
        /// </summary>
        public int CharOffset;
        /// <summary>
        /// The font the current style contains
        /// </summary>
        Font Font;
        /// <summary>
        /// Sets the indentation of the first line of a paragraph and all following lines.
        /// </summary>
        public int Indent;
        /// <summary>
        /// Sets the indentation of all lines of a paragraph except the first line.
        /// </summary>
        public int HangingIndent;
        /// <summary>
        /// Sets the indentation of all lines in a paragraph.
        /// </summary>
        public int RightIndent;
        /// <summary>
        /// Tabulations
        /// </summary>
        public int[] Tabs;

        /// <summary>
        /// Reference to a RTF object 
        /// </summary>
        public RichTextBox RTF { get { return _rtf; } set { _rtf = value; } }

        /// <summary>
        /// Retrieves/sets the font of the text in the RTF object
        /// </summary>
        public FontFamily FontFamily
        {
            get
            {
                // These defaults only answer reads; they create no Font.
                if (Font == null)
                    return FontFamily.GenericSansSerif; // default value when not defined

                return Font.FontFamily;
            }
            // Font is immutable, so each font setter rebuilds it from the other two current
            // values. With no Font yet the defaults fill the gaps, e.g. FontSize = 12 gives
            // sans-serif, 12, Regular.
            set
            {
                float size = FontSize;
                FontStyle style = FontStyle;
                Font = new Font(value, size, style);
            }
        }
        /// <summary>
        /// Retrieves/sets the text size for the RTF
        /// </summary>
        public float FontSize
        {
            get
            {
                if (Font == null)
                    return 10.0f; // 10 is default font size

                return Font.Size;
            }
            set
            {
                FontFamily family = FontFamily;
                FontStyle style = FontStyle;
                Font = new Font(family, value, style);
            }
        }
        /// <summary>
        /// Style of the font in the RTF
        /// </summary>
        public FontStyle FontStyle
        {
            get
            {
                if (Font == null)
                    return FontStyle.Regular;

                return Font.Style;
            }
            set
            {
                float size = FontSize;
                FontFamily family = FontFamily;
                Font = new Font(family, size, value);
            }
        }
        /// <summary>
        /// Font Color
        /// </summary>
        public Color Color = Color.Transparent;

        public RtfStyle()
        { } // nothing

        /// <summary>
        /// Gets data from the RichTextBox object
        /// </summary>
        /// <param name="rtf"></param>
        public RtfStyle(RichTextBox rtf)
        {
            _rtf = rtf;
            // SelectionFont can be null when the selection spans several fonts, and Font then
            // stays null.
            Font = _rtf.SelectionFont;
        }
        /// <summary>
        /// Initializes the variables
        /// </summary>
        /// <param name="size">Size for the Font</param>
        /// <param name="style">Style of the Font</param>
        /// <param name="indent">Indentation</param>
        /// <param name="alignment">Paragraph alignment</param>
        /// <param name="color">Font color</param>
        public RtfStyle(float size, FontStyle style, int indent, HorizontalAlignment alignment, Color color)
            : this()
        {
            // Setting the size creates the Font from the defaults and setting the style rebuilds
            // it, e.g. (8, Bold) gives sans-serif, 8, Bold.
            FontSize = size;
            FontStyle = style;
            Indent = indent;
            Alignment = alignment;
            Color = color;
        }
        /// <summary>
        /// Copy from another style
        /// </summary>
        /// <param name="baseStyle"></param>
        public RtfStyle(RtfStyle baseStyle)
        {
            // Copies only size, style, indent, alignment and color; Bullet, CharOffset, the
            // hanging and right indents, Tabs and the stored box keep their defaults.
            FontSize = baseStyle.FontSize;
            FontStyle = baseStyle.FontStyle;
            Indent = baseStyle.Indent;
            Alignment = baseStyle.Alignment;
            Color = baseStyle.Color;
        }

        /// <summary>
        /// Assigns the internal data to the current RTF
        /// </summary>
        /// <param name="rtf"></param>
        public void Apply(RichTextBox rtf)
        {
            _rtf = rtf;
            if (Font != null)
            {
                // Takes the family from the box's current selection, so the style keeps its size
                // and style but follows the box's family. This also replaces the Font stored in
                // this style.
                FontFamily = rtf.SelectionFont.FontFamily;
                rtf.SelectionFont = Font;
            }
            rtf.SelectionBullet = Bullet;
            rtf.SelectionCharOffset = CharOffset;

            // Transparent means the selection color is left as it is.
            if (Color != Color.Transparent)
                rtf.SelectionColor = Color;
            rtf.SelectionHangingIndent = HangingIndent;
            rtf.SelectionRightIndent = RightIndent;
            // Alignment and first-line indent are paragraph formats. They are set only when the
            // box text is empty or ends in a newline, i.e. when writing at the end starts a new
            // paragraph.
            if (rtf.Text.Length == 0 || rtf.Text.EndsWith("\n", StringComparison.Ordinal))
            {
                rtf.SelectionAlignment = Alignment;
                rtf.SelectionIndent = Indent;
            }

            // A null Tabs leaves the existing tab stops in place.
            if (Tabs != null)
                rtf.SelectionTabs = Tabs;
        }
        /// <summary>
        /// Apply the internal data to the stored RTF
        /// </summary>
        public void Apply()
        {
            if (_rtf != null)
                Apply(_rtf);
        }

        /// <summary>
        /// Writes the text into the RTF box then completes the line
        /// </summary>
        /// <param name="rtf">The RichTextBox to be used</param>
        /// <param name="text">The text to be inserted</param>
        public void WriteLine(RichTextBox rtf, string text)
        {
            Write(rtf, text + "\n");
        }
        /// <summary>
        /// Writes the text into the stored RTF box then completes the line
        /// </summary>
        /// <param name="text">The text to be inserted</param>
        public void WriteLine(string text)
        {
            Write(text + "\n");
        }
        /// <summary>
        /// Insert a new empty line to the stored RTF
        /// </summary>
        public void WriteLine()
        {
            Write("\n");
        }
        /// <summary>
        /// Inserts the text into the provided RTF
        /// </summary>
        /// <param name="rtf">The RichTextBox to be used</param>
        /// <param name="text">Text to be inserted</param>
        public void Write(RichTextBox rtf, string text)
        {
            _rtf = rtf;
            Write(text);
        }
        /// <summary>
        /// Inserts the text into the stored RTF
        /// </summary>
        /// <param name="text">The text to be inserted</param>
        public void Write(string text)
        {
            // Formats are applied before the text is inserted, so the new text takes them; with no
            // stored box nothing is written.
            Apply();
            if (_rtf != null)
                _rtf.SelectedText = text;
        }

    }
}
