/*
 * Shows an animated error icon carrying an error message in its tooltip and in a dialog on click.
 * A non-null Message makes the control visible and starts a 500 ms timer that cycles through the
 * icon frames; a null Message hides it and stops the timer.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    public class ErrorPicture : UserControl
    {
        private IContainer components;
        private PictureBox pictureBox;
        private Timer timer;

        private string _message;
        private ImageList _imageList;
        private ToolTip toolTip;

        private int _index;

        public ErrorPicture()
        {
            InitializeComponent();
            _imageList = new ImageList();
            _imageList.ImageSize = new Size(20, 20);
            // Frames are 20x20 images loaded from the embedded bitmap; frame 0 is shown until the
            // timer starts.
            UIHelper.LoadImages(_imageList, "Bentley.EC.DBStructure.Resources.ErrorIcons.bmp");
            _index = 0;
            pictureBox.Image = _imageList.Images[_index];
        }

        public string Message
        {
            get { return _message; }
            set 
            {
                _message = value;
                /* We will show the animation if we have an error message */
                timer.Enabled = Visible = value != null;
                /* And show a nice little tooltip */
                toolTip.SetToolTip(pictureBox, _message);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ErrorPicture));
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.timer = new System.Windows.Forms.Timer(this.components);
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // pictureBox
            // 
            resources.ApplyResources(this.pictureBox, "pictureBox");
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.TabStop = false;
            this.pictureBox.DoubleClick += new System.EventHandler(this.showMessageInBox);
            this.pictureBox.Click += new System.EventHandler(this.showMessageInBox);
            // 
            // timer
            // 
            this.timer.Interval = 500;
            this.timer.Tick += new System.EventHandler(this.timer_Tick);
            // 
            // toolTip
            // 
            this.toolTip.IsBalloon = true;
            this.toolTip.ShowAlways = true;
            // 
            // ErrorPicture
            // 
            this.Controls.Add(this.pictureBox);
            this.Name = "ErrorPicture";
            resources.ApplyResources(this, "$this");
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Advances one frame per tick and wraps by the frame count; with 4 frames the index runs
        /// 0, 1, 2, 3, 0.
        /// </summary>
        private void timer_Tick(object sender, EventArgs e)
        {
            _index++;
            _index %= _imageList.Images.Count;
            pictureBox.Image = _imageList.Images[_index];
        }

        /// <summary>
        /// Wired to both Click and DoubleClick; nothing is shown when there is no message.
        /// </summary>
        private void showMessageInBox(object sender, EventArgs e)
        {
            if (_message != null)
                MessageBox.Show(this, _message, LocalizedStrings.ErrorMessage, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }
    }
}
