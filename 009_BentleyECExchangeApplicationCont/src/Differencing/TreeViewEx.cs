/*
 * Extends the tree view to restyle items and to paint disabled or hidden checkboxes itself through
 * native custom draw. WndProc catches this control's reflected WM_NOTIFY and passes it to
 * HandleNotify. At each paint stage, HandleNotify asks for item notifications, applies each node's
 * font and colors before the node is drawn, and afterwards lets PaintCheckBox paint over the
 * checkbox area of TreeNodeEx nodes. Font handles made for the device context are cached per Font
 * and freed on dispose.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using Bentley.UI.Controls.WinForms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class TreeViewEx : TreeView
        {
        /// <summary>
        /// Maps each Font to the single GDI handle made from it by ToHfont, so repainting never
        /// creates a second handle for the same Font; entries are only ever added, and all handles
        /// are deleted in Dispose.
        /// </summary>
        private Dictionary<Font, IntPtr> _fontHandleMap = new Dictionary<Font, IntPtr>(10);

        public TreeViewEx()
            {
            }

        #region Windows Dispose

        /// <summary>
        /// Release allocated system resources.
        /// </summary>
        /// <param name="disposing">True if Dispose() was called by client code.</param>
        protected override void Dispose (bool disposing)
            {
            // Deletes every cached GDI font handle; this runs whether or not disposing is true,
            // because the handles are unmanaged.
            foreach (IntPtr handle in _fontHandleMap.Values)
                DeleteObject(handle);

            base.Dispose(disposing);
            }

        #endregion

        #region Custom draw processing

        private const int NM_CUSTOMDRAW = -12;
        private const int CDDS_PREPAINT = 0x00000001;
        private const int CDDS_ITEM = 0x00010000;
        /// <summary>
        /// Item stages combine the item bit with a stage bit: 0x00010000 | 0x00000001 gives
        /// 0x00010001 for item prepaint, and with 0x00000002 gives 0x00010002 for item postpaint.
        /// </summary>
        private const int CDDS_ITEMPREPAINT = CDDS_ITEM | CDDS_PREPAINT;
        private const int CDDS_ITEMPOSTPAINT = CDDS_ITEM | 0x00000002;
        private const int CDRF_DODEFAULT = 0x00000000;
        private const int CDRF_NEWFONT = 0x00000002;
        private const int CDRF_NOTIFYPOSTPAINT = 0x00000010;
        private const int CDRF_NOTIFYITEMDRAW = 0x00000020;

        [DllImport("gdi32.dll", SetLastError = true)]
        private static extern IntPtr SelectObject (HandleRef hDC, HandleRef hObject);

        [DllImport("gdi32.dll", SetLastError = true)]
        private static extern int DeleteObject (IntPtr hObject);

        [StructLayout(LayoutKind.Sequential)]
        private struct RECT
            {
            public int left;
            public int top;
            public int rigth;
            public int bottom;
            }

        [StructLayout(LayoutKind.Sequential)]
        private struct NMCUSTOMDRAW
            {
            public NMHDR hdr;
            public int dwDrawStage;
            public IntPtr hdc;
            public RECT rc;
            public IntPtr dwItemSpec;
            public int uItemState;
            public IntPtr lItemlParam;
            }

        [StructLayout(LayoutKind.Sequential)]
        private struct NMTVCUSTOMDRAW
            {
            public NMCUSTOMDRAW nmcd;
            public int clrText;
            public int clrTextBk;
            }

        /// <summary>
        /// Handle WM_NOTIFY messages
        /// </summary>
        /// <param name="msg">message</param>
        /// <returns>Result of processing</returns>
        private int HandleNotify (Message msg)
            {
            // Zero means CDRF_DODEFAULT, and WndProc then also passes the message to the base
            // control. The result stays zero when LParam is null or the notification is not custom
            // draw.
            int result = 0;

            if (!msg.LParam.Equals(IntPtr.Zero))
                {
                // Only the common header is read first, to check the notification code; the larger
                // tree custom draw structure is read from the same pointer only after that check.
                object obj = msg.GetLParam(typeof(NMHDR));
                if (obj is NMHDR)
                    {
                    NMHDR nMHDR = (NMHDR)obj;
                    // Process custom draw notifications only
                    if (nMHDR.code == NM_CUSTOMDRAW)
                        {
                        obj = msg.GetLParam(typeof(NMTVCUSTOMDRAW));
                        if (obj is NMTVCUSTOMDRAW)
                            {
                            NMTVCUSTOMDRAW nmTvCustomDraw = (NMTVCUSTOMDRAW)obj;

                            // Any exception while a stage is handled is caught and ignored,
                            // leaving result at its last value. In the item prepaint stage that
                            // value is still zero, so the item is drawn in the default way.
                            try
                                {
                                switch (nmTvCustomDraw.nmcd.dwDrawStage)
                                    {
                                    case CDDS_PREPAINT: // Before the paint cycle begins
                                        // Returning 0x20 at prepaint asks the control to send an
                                        // item prepaint notification for each item in this paint
                                        // cycle.
                                        result = CDRF_NOTIFYITEMDRAW; // request notifications before drawing items
                                        break;

                                    case CDDS_ITEMPREPAINT | CDDS_ITEM: // Drawing cycle beginning for a tree item
                                        {
                                        // dwItemSpec carries the native item handle, which
                                        // FromHandle maps back to the managed node; nodes that are
                                        // not TreeNodeEx keep the default styling.
                                        TreeNode node = TreeNode.FromHandle(this, nmTvCustomDraw.nmcd.dwItemSpec);
                                        TreeNodeEx nodeEx = node as TreeNodeEx;
                                        if (null != nodeEx)
                                        {
                                            // Get render styles of the item
                                            OwnerDrawPropertyBag renderer = GetItemRenderStyles(node, nmTvCustomDraw.nmcd.uItemState);

                                            if (null != renderer)
                                                {
                                                // Specify new font for item DC
                                                if (null != renderer.Font)
                                                    {
                                                    IntPtr hFont;
                                                    // Check if we already know a font handle matching the specified font.
                                                    // This is to avoid createing multiple font handles for the same font. 
                                                    if (!_fontHandleMap.TryGetValue(renderer.Font, out hFont))
                                                        {
                                                        // Create a font handle from the specified font
                                                        hFont = renderer.Font.ToHfont();
                                                        _fontHandleMap.Add(renderer.Font, hFont);
                                                        }

                                                    // Selects the cached font into the item's device
                                                    // context, which is why the flags returned for this
                                                    // stage include CDRF_NEWFONT.
                                                    SelectObject(new HandleRef(nmTvCustomDraw.nmcd, nmTvCustomDraw.nmcd.hdc), new HandleRef(renderer, hFont));
                                                    }

                                                // Change colours of the node
                                                bool mustUpdate = false;
                                                // An empty Color means no override; ToWin32 converts
                                                // a set color into the COLORREF layout that the
                                                // native struct uses.
                                                if (!renderer.BackColor.IsEmpty)
                                                    {
                                                    nmTvCustomDraw.clrTextBk = ColorTranslator.ToWin32(renderer.BackColor);
                                                    mustUpdate = true;
                                                    }

                                                if (!renderer.ForeColor.IsEmpty)
                                                    {
                                                    nmTvCustomDraw.clrText = ColorTranslator.ToWin32(renderer.ForeColor);
                                                    mustUpdate = true;
                                                    }

                                                // The struct was copied out of native memory, so
                                                // changed colors reach the control only after they
                                                // are written back to the same LParam; if nothing
                                                // changed, nothing is written.
                                                if (mustUpdate)
                                                    Marshal.StructureToPtr(nmTvCustomDraw, msg.LParam, false);
                                                }
                                        }

                                        // Request notification after drawing item
                                        result = CDRF_NOTIFYPOSTPAINT | // Notify after paint
                                            CDRF_NEWFONT;               // A new font was selected
                                        }

                                        break;

                                    case CDDS_ITEMPOSTPAINT | CDDS_ITEM: // Drawing cycle ending
                                        {
                                        TreeNode node = TreeNode.FromHandle(this, nmTvCustomDraw.nmcd.dwItemSpec);
                                        TreeNodeEx nodeEx = node as TreeNodeEx;
                                        if (null != nodeEx)
                                            {
                                            // This stage runs after native drawing, so
                                            // PaintCheckBox paints over the checkbox the control
                                            // drew.
                                            Graphics gx = Graphics.FromHdc(nmTvCustomDraw.nmcd.hdc);
                                            PaintCheckBox(nodeEx, gx);
                                            gx.Dispose();
                                            }

                                        result = CDRF_DODEFAULT; // Paint item as usual
                                        }
                                        break;
                                    }
                                }
                            catch (System.Exception)
                                {
                                }
                            }
                        }
                    }
                }

            return result;
            }

        #endregion

        private void PaintCheckBox (TreeNodeEx node, Graphics gx)
            {
            // Returns when the tree shows no checkboxes, or when the node's checkbox is visible
            // and enabled, because the native drawing stands for those. Only hidden or disabled
            // checkboxes are repainted here.
            if (!this.CheckBoxes || (node.CheckboxVisible && node.CheckboxEnabled))
                return;

            Rectangle nodeBounds = node.Bounds;
            // The checkbox square is 15 by 15 pixels, placed 35 pixels left of the node bounds.
            // For example, node bounds at X 60, Y 20 give a square at (25, 20) and an inner draw
            // point of (27, 22).
            Rectangle checkboxBounds = new Rectangle(nodeBounds.X - 35, node.Bounds.Y, 15, 15);

            // Filling with the background erases the native checkbox, so a hidden checkbox leaves
            // at most the connector line.
            ClearCheckbox(checkboxBounds, gx);

            if (ShowLines)
                {
                DrawNodeLines(node, checkboxBounds, gx);
                }

            if (!node.CheckboxVisible)
                return;

            System.Windows.Forms.VisualStyles.CheckBoxState state =
                (node.Checked ? System.Windows.Forms.VisualStyles.CheckBoxState.CheckedDisabled : System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedDisabled);

            Point innerPos = new Point(checkboxBounds.Left + 2, checkboxBounds.Top + 2);

            // DrawCheckBox draws about 2-3 pxls to the right of intended position.
            // NodeBounds inluded just to complete api.
            CheckBoxRenderer.DrawCheckBox(gx, innerPos, nodeBounds, "", Font, false, state);
            }

        private void ClearCheckbox (Rectangle bounds, Graphics gx)
            {
            using (Brush brush = new SolidBrush(BackColor))
                gx.FillRectangle(brush, bounds);
            }

        private static void DrawNodeLines (TreeNodeEx node, Rectangle bounds, Graphics gx)
            {
            // Coordinates are relative to the checkbox square. With the square at (25, 20), the
            // horizontal dotted line runs from (26, 28) to (40, 28), and an expanded node with
            // children adds a vertical stub from (33, 28) to (33, 36).
            NodeLineType lineType = node.NodeLineType;
            if (lineType == NodeLineType.None)
                return;

            using (Pen pen = new Pen(SystemColors.ControlDark, 1.0f))
                {
                pen.DashStyle = DashStyle.Dot;

                // Draw dotted straight line
                gx.DrawLine(pen
                           , new Point(bounds.X + 1, bounds.Y + 8)
                           , new Point(bounds.X + 15, bounds.Y + 8));

                if ((lineType == NodeLineType.WithChildren) && (node.IsExpanded))
                    {
                    gx.DrawLine(pen
                               , new Point(bounds.X + 8, bounds.Y + 8)
                               , new Point(bounds.X + 8, bounds.Y + 16));
                    }
                }
            }

        /// <summary>
        /// Processes reflected notification messages.
        /// </summary>
        /// <param name="m">message</param>
        protected override void WndProc (ref Message m)
            {
            bool handled = false;
            switch (m.Msg)
                {
                case (0x2000 + 0x4E): // reflected WM_NOTIFY
                    // Only notifications whose WParam equals this control's handle are handled
                    // here; all others go straight to the base control.
                    if (m.WParam.Equals(Handle))
                        {
                        int result = HandleNotify(m);
                        m.Result = new IntPtr(result);
                        // A nonzero result counts as handled and skips the base WndProc; a zero
                        // result still lets default processing run.
                        handled = (result != 0);
                        }
                    break;
                }

            if (!handled)
                base.WndProc(ref m);
            }
        }
    }
