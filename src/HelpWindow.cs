/*
 * Builds in code a fixed-size dialog that shows the assembly's version and an expiry value
 * supplied by the caller, with an OK button that closes it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BELVIFEN {
	/// <summary>
	/// Shows the program's version and the licence's expiry date.
	/// </summary>
	public class HelpWindow : Form {
		private Label text;
		private Button ok_button;

		public HelpWindow(int page, ValueType expire_date) {
			Text = "Version";
			ClientSize = new Size(360, 130);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			text = new Label();
			text.Location = new Point(12, 12);
			text.Size = new Size(336, 70);
			// A null expire_date prints as a dash, and any other value prints through its own
			// ToString.
			text.Text = string.Format("BELVIFEN\r\nversion {0}\r\nlicense expires: {1}",
				typeof(HelpWindow).Assembly.GetName().Version,
				expire_date == null ? "-" : expire_date.ToString());
			Controls.Add(text);
			ok_button = new Button();
			ok_button.Text = "OK";
			ok_button.Location = new Point(270, 92);
			ok_button.Click += ok_button_Click;
			Controls.Add(ok_button);
			// Pressing Enter clicks OK, which closes the form.
			AcceptButton = ok_button;
		}

		private void ok_button_Click(object sender, EventArgs e) {
			Close();
		}
	}
}
