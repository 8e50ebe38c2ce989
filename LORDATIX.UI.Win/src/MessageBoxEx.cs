using System;
using System.Drawing;
using System.Windows.Forms;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// A message box with buttons of the caller's own texts: ShowDialog returns the DialogResult of the
	/// button pressed (Esc gives the Cancel button's, Enter the first button's).
	/// </summary>
	public class MessageBoxEx : Form
	{
		private readonly Label moMessage = new Label { AutoSize = true, MaximumSize = new Size(420, 0) };
		private readonly PictureBox moIcon = new PictureBox { Size = new Size(32, 32), SizeMode = PictureBoxSizeMode.Zoom, Visible = false };
		private readonly FlowLayoutPanel moButtons = new FlowLayoutPanel
		{
			Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true,
			AutoSizeMode = AutoSizeMode.GrowAndShrink, Padding = new Padding(8), WrapContents = false
		};
		private MessageBoxIcon meIconType;

		public MessageBoxEx()
		{
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Controls.Add(this.moMessage);
			this.Controls.Add(this.moIcon);
			this.Controls.Add(this.moButtons);
		}

		public string Message
		{
			get => this.moMessage.Text;
			set => this.moMessage.Text = value;
		}

		public MessageBoxIcon IconType
		{
			get => this.meIconType;
			set
			{
				this.meIconType = value;
				Icon loIcon = IconOf(value);
				this.moIcon.Image?.Dispose();
				this.moIcon.Image = loIcon?.ToBitmap();
				this.moIcon.Visible = loIcon != null;
			}
		}

		/// <summary>Adds a button after the ones already there; pressing it closes the box with aeResult.</summary>
		public void AddButton(string asText, DialogResult aeResult)
		{
			var loButton = new Button { Text = asText, DialogResult = aeResult, AutoSize = true, MinimumSize = new Size(75, 23) };
			this.moButtons.Controls.Add(loButton);
			// The panel flows right to left, so the newest button goes first in its list to stand rightmost.
			this.moButtons.Controls.SetChildIndex(loButton, 0);
			if (this.AcceptButton == null) this.AcceptButton = loButton;
			if (aeResult == DialogResult.Cancel) this.CancelButton = loButton;
		}

		private static Icon IconOf(MessageBoxIcon aeIcon)
		{
			switch (aeIcon)
			{
				case MessageBoxIcon.Hand: return SystemIcons.Hand;
				case MessageBoxIcon.Question: return SystemIcons.Question;
				case MessageBoxIcon.Exclamation: return SystemIcons.Exclamation;
				case MessageBoxIcon.Asterisk: return SystemIcons.Asterisk;
				default: return null;
			}
		}

		/// <summary>Places the icon, the text and the buttons and fits the box around them.</summary>
		protected override void OnLoad(EventArgs e)
		{
			int liLeft = this.moIcon.Visible ? 56 : 12;
			this.moIcon.Location = new Point(12, 12);
			this.moMessage.Location = new Point(liLeft, 12 + (this.moIcon.Visible ? Math.Max(0, (32 - this.moMessage.Height) / 2) : 0));
			Size loButtons = this.moButtons.GetPreferredSize(Size.Empty);
			int liTop = Math.Max(this.moIcon.Visible ? this.moIcon.Bottom : 0, this.moMessage.Bottom) + 12;
			this.ClientSize = new Size(Math.Max(Math.Max(this.moMessage.Right + 12, loButtons.Width), 200), liTop + loButtons.Height);
			base.OnLoad(e);
		}
	}
}
