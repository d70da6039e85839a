namespace Bentley.RSS.Controls
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    /// <summary>Extends the default <see cref="TextBox"/> control.</summary>
    [ToolboxItem(true)]
    public class TextBoxEx : TextBox
    {
        /// <summary>
        /// Messages after which the border is painted again over the non-client area.
        /// </summary>
        private const int WM_PAINT = 0x000F;
        private const int WM_CTLCOLOREDIT = 0x0133;

        /// <summary>
        /// Set on hover and cleared on leave, so a pointer resting over the box keeps the hot
        /// color.
        /// </summary>
        private bool m_isMouseOver;

        /// <summary>Gets or sets whether the border is drawn with the highlight color when focused or hovered.</summary>
        public bool HotTrack
        {
            get { return this.m_hotTrack; }

            set
            {
                this.m_hotTrack = value;
                this.Invalidate();
            }
        }
        private bool m_hotTrack = true;

        /// <summary>Gets or sets the color of the border.</summary>
        public Color BorderColor
        {
            get { return this.m_borderColor; }
            
            set
            {
                this.m_borderColor = value;
                this.Invalidate();
            }
        }
        private Color m_borderColor = Color.LightGray;

        /// <summary>Gets or sets the highlight color.</summary>
        public Color HotColor
        {
            get { return this.m_hotColor; }

            set
            {
                this.m_hotColor = value;
                this.Invalidate();
            }
        }
        private Color m_hotColor = SystemColors.Highlight;

        /// <summary>Intializes a new instance of the <see cref="TextBoxEx"/> class.</summary>
        public TextBoxEx()
        {
        }

        /// <summary>Handles the <see cref="Control.MouseHover"/> event.</summary>
        /// <param name="e">The event's data.</param>
        protected override void OnMouseHover(EventArgs e)
        {
            this.m_isMouseOver = true;
            // The setter repaints, so this also redraws the border; it leaves HotTrack on for
            // later focus changes.
            this.HotTrack = true;
            base.OnMouseHover(e);
        }

        /// <summary>Handles the <see cref="Control.MouseLeave"/> event.</summary>
        /// <param name="e">The event's data.</param>
        protected override void OnMouseLeave(EventArgs e)
        {
            this.m_isMouseOver = false;
            // Hot tracking stays on while focused so the border keeps the hot color after the
            // pointer leaves.
            if (this.Focused)
            {
                this.HotTrack = true;
            }
            else
            {
                this.HotTrack = false;
            }

            base.OnMouseLeave(e);
        }

        /// <summary>Handles the <see cref="Control.GotFocus"/> event.</summary>
        /// <param name="e">The event's data.</param>
        protected override void OnGotFocus(EventArgs e)
        {
            // With hot tracking off, focus makes no change to the border, so no repaint is needed.
            if (this.m_hotTrack)
            {
                this.Invalidate();
            }

            base.OnGotFocus(e);
        }

        /// <summary>Handles the <see cref="Control.LostFocus"/> event.</summary>
        /// <param name="e">The event's data.</param>
        protected override void OnLostFocus(EventArgs e)
        {
            if (this.m_hotTrack)
            {
                this.Invalidate();
            }

            base.OnLostFocus(e);
        }

        /// <summary>Overrides the default <see cref="Control.WndProc"/> method to to handle <see cref="WM_CTLCOLOREDIT"/> and <see cref="WM_PAINT"/> events.</summary>
        /// <param name="m">The message to be sent.</param>
        protected override void WndProc(ref Message m)
        {
            // The default painting runs first and the border is drawn on top, otherwise it would
            // be painted over.
            base.WndProc(ref m);

            //see if the message is a windows CTLCOLOREDIT or PAINT message.
            if (m.Msg == WM_PAINT || m.Msg == WM_CTLCOLOREDIT)
            {
                //get the DC of the window.
                IntPtr hDC = GetWindowDC(m.HWnd);
                // No device context means nothing can be drawn, and no ReleaseDC call is needed.
                if (hDC.ToInt32() == 0)
                {
                    return;
                }

                //Only draw the border if the borderStyle is type FixedSingle.
                if (this.BorderStyle == BorderStyle.FixedSingle)
                {
                    //Create a pen with the specified border color.
                    Pen borderPen = new Pen(this.m_borderColor, 1);

                    // With hot tracking off the pen keeps BorderColor whatever the focus or hover
                    // state.
                    if (this.m_hotTrack)
                    {
                        if (this.Focused)
                        {
                            borderPen.Color = this.m_hotColor;
                        }
                        else if (this.m_isMouseOver)
                        {
                            borderPen.Color = this.m_hotColor;
                        }
                        else
                        {
                            // Focus wins over hover; hover only counts when the box is not
                            // focused.
                            borderPen.Color = this.m_borderColor;
                        }
                    }

                    //create the graphics object that creates the border.
                    Graphics gph = Graphics.FromHdc(hDC);

                    //set the smoothing mode to anti alias or the corners will look rigid.
                    gph.SmoothingMode = SmoothingMode.AntiAlias;

                    //Draw the border.
                    gph.DrawRectangle(borderPen, 0, 0, Width - 1, Height - 1);

                    //dispose of the pen.
                    borderPen.Dispose();
                    gph.Dispose();
                }

                // Zero is returned for both message types once the border has been drawn.
                m.Result = IntPtr.Zero;

                //release the window DC
                ReleaseDC(m.HWnd, hDC);
            }
        }

        /// <summary>Retrieves the DeviceContext (DC) for the entire window(including title bar, menus and scroll bars.</summary>
        /// <param name="hWnd">HWND handle of the control having its DC retrieved.</param>
        /// <returns>Returns an IntPtr to the given DeviceContext.</returns>
        [DllImport("user32.dll")]
        private static extern IntPtr GetWindowDC(IntPtr hWnd);

        /// <summary>Releases the control back to windows.</summary>
        /// <param name="hWnd">HWND handle of the window.</param>
        /// <param name="hDC">IntPtr handle of the window.</param>
        /// <returns>Return an int.</returns>
        [DllImport("user32.dll")]
        private static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);
    }
}
