/*
 * A Windows Forms control wraps a docked inner label, passing through its text, image, alignments,
 * cursor and tooltip, and can drag a window when the inner label is pressed and moved. MovParent
 * picks the target: 0 disables dragging, 1 drags the parent form and 2 drags the direct parent. A
 * mouse-down records the target's position once, a left-button move runs the drag through the
 * static SendMessage, and a double-click puts the target back at the recorded position.
 */
namespace Galdenix
{
	using System;
	using System.Drawing;
	using System.Windows.Forms;

	public class Label : System.Windows.Forms.UserControl
	{
		public const int WM_NCLBUTTONDOWN = 0xA1;
		public const int HT_CAPTION = 0x2;

		private Color clrBorder;
		private int radius;
		private int movparent;
		private int pleft = -1, ptop = -1;
		ToolTip Tip = new ToolTip();
		private System.Windows.Forms.Label BoxLabel;
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Shared by all instances and set during a drag, so a nested call reached through DoEvents
		/// returns at once instead of starting a second loop.
		/// </summary>
		private static bool moving;

		/// <summary>
		/// Window messages to the program's own windows, where there is no user32: a caption press
		/// (WM_NCLBUTTONDOWN, HT_CAPTION) moves the window with the mouse until the button is let
		/// go, as Windows does; any other message goes to the control's window procedure.
		/// </summary>
		public static int SendMessage(IntPtr hWnd, int Msg, int wParam, int lParam)
		{
			Control c = Control.FromHandle(hWnd);
			if (c == null || moving) return 0;
			if (Msg == WM_NCLBUTTONDOWN && wParam == HT_CAPTION)
			{
				moving = true;
				// The window follows the cursor's offset from the press: start (100,100), origin
				// (10,10) and cursor (130,90) give location (40,0); DoEvents keeps input flowing
				// until Left alone is no longer held.
				Point start = Cursor.Position, origin = c.Location;
				while (Control.MouseButtons == MouseButtons.Left)
				{
					Application.DoEvents();
					c.Location = new Point(origin.X + Cursor.Position.X - start.X, origin.Y + Cursor.Position.Y - start.Y);
				}
				moving = false;
				return 0;
			}
			// WndProc takes its Message by reference, so Invoke writes the changed struct back
			// into the array and its Result can be read afterwards.
			object[] m = { Message.Create(hWnd, Msg, (IntPtr)wParam, (IntPtr)lParam) };
			typeof(Control).GetMethod("WndProc", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(c, m);
			return ((Message)m[0]).Result.ToInt32();
		}
		public static bool ReleaseCapture()
		{
			if (Form.ActiveForm != null) Form.ActiveForm.Capture = false;
			return true;
		}

		public Label(){
			InitializeComponent();
			this.TabStop=false;
			BoxLabel.MouseDown += new MouseEventHandler(Galdenix_MouseDown);
			BoxLabel.MouseMove += new MouseEventHandler(Galdenix_MouseMove);
			BoxLabel.DoubleClick += new EventHandler(Galdenix_DoubleClick);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always),
		 System.ComponentModel.Browsable(true),
		 System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible),
		 System.ComponentModel.Bindable(true)] 
		public override string Text {
			get { return BoxLabel.Text; }
			set { BoxLabel.Text = value; }
		}

		public string LabelCursor
		{
			set{ 
				CursorConverter cursorConverter = new CursorConverter();
				Cursor cursor = (Cursor) cursorConverter.ConvertFromString(value);
				BoxLabel.Cursor=cursor;
			}
		}

		/// <summary>
		/// The getter always returns 0; setting pads the current text with spaces to that total
		/// width, so it only has effect after Text is set.
		/// </summary>
		public int PadLeft {
			get{return 0;}
			set{BoxLabel.Text=BoxLabel.Text.PadLeft(value);}
		}
		public Image Image {
			get { return BoxLabel.Image; }
			set{ BoxLabel.Image= value; }
		}
		public ContentAlignment TextAlign {
			get { return BoxLabel.TextAlign; }
			set{ BoxLabel.TextAlign=value; }
		}
		public ContentAlignment ImageAlign {
			get { return BoxLabel.ImageAlign; }
			set{ BoxLabel.ImageAlign= value; }
		}
		public int MovParent {
			get { return movparent; }
			set{ movparent= value; }
		}
		public Color BorderColor {
			get { return clrBorder; }
			set{ clrBorder = value; }
		}
		public int Radius{
			get { return radius;}
			set{radius=value;}
		}
		public string TipLabel{set{Tip.SetToolTip(BoxLabel, value);}}

		private void Galdenix_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e) {

			// With the left button held, capture is released and the drag loop blocks this handler
			// until the button is let go.
			if (movparent==0) return;
			if( e.Button == MouseButtons.Left ) {
				ReleaseCapture();
				if(movparent==1) SendMessage(this.ParentForm.Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0);
				else if(movparent==2) {
					// A control named LineFocus on the form, if present, is hidden before the
					// parent moves.
					if(this.ParentForm.Controls["LineFocus"]!=null) this.ParentForm.Controls["LineFocus"].Visible=false;
					SendMessage(this.Parent.Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0);
				}
			}
			base.OnMouseMove(e);
		}
		private void Galdenix_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e) {
			// -1 marks no recorded position; only the first press records, so a double-click
			// restores the spot from before the first drag.
			if(pleft==-1) {
				if(movparent==1){
					pleft=this.ParentForm.Left;
					ptop=this.ParentForm.Top;
				}
				else if(movparent==2){
					pleft=this.Parent.Left;
					ptop=this.Parent.Top;
				}
			}
		}
		private void Galdenix_DoubleClick(object sender, System.EventArgs e) {
			// Exceptions while moving, such as having no parent form, are swallowed.
			try{
				if (movparent==0) return;
				if(pleft>-1) {
					if(movparent==1)
						this.ParentForm.Location=new Point(pleft,ptop);
					else if(movparent==2)
						this.Parent.Location=new Point(pleft,ptop);
				}
			}catch{}
		}

		protected override void Dispose( bool disposing ){
			if( disposing ){
				if (components != null)components.Dispose();
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// The inner label fills the control inside a 2-pixel padding over a transparent
		/// background.
		/// </summary>
		private void InitializeComponent() {
			this.BoxLabel = new System.Windows.Forms.Label();
			this.SuspendLayout();
			this.BoxLabel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.BoxLabel.Location = new System.Drawing.Point(2, 2);
			this.BoxLabel.Name = "BoxLabel";
			this.BoxLabel.Size = new System.Drawing.Size(60, 16);
			this.BoxLabel.TabIndex = 0;
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.BackColor = System.Drawing.Color.Transparent;
			this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			this.Controls.Add(this.BoxLabel);
			this.DoubleBuffered = true;
			this.Name = "Label";
			this.Padding = new System.Windows.Forms.Padding(2);
			this.Size = new System.Drawing.Size(64, 20);
			this.ResumeLayout(false);
		}
	}
}
