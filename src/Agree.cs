/*
 * Builds a fixed-size modal dialog holding a read-only, scrollable text of terms followed by the
 * upload and expiry dates, with Agree and Disagree buttons underneath. The caller reads the public
 * agreed field once the dialog has closed. Each button handler sets that field and then closes the
 * form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BELVIFEN {
	/// <summary>
	/// Shows the licence terms with the upload and expiry dates; agreed is true only when the user
	/// pressed Agree.
	/// </summary>
	public class Agree : Form {
		/// <summary>
		/// Set false in the constructor and made true only by agree_button_Click, so closing
		/// through the title bar counts as a refusal.
		/// </summary>
		public bool agreed;
		private TextBox terms;
		private Button agree_button;
		private Button disagree_button;

		public Agree(ValueType upload_date, ValueType expire_date) {
			agreed = false;
			Text = "License";
			ClientSize = new Size(520, 360);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterParent;

			terms = new TextBox();
			terms.Multiline = true;
			terms.ReadOnly = true;
			terms.ScrollBars = ScrollBars.Vertical;
			terms.Location = new Point(10, 10);
			terms.Size = new Size(500, 300);
			// A null date prints "-", and any other value is shown through its own ToString.
			terms.Text = "License terms\r\n\r\n"
				+ "This program is licensed, not sold. It may be used only while a valid license is held and "
				+ "until the license expires. It comes without warranty; the user checks the circuits it makes "
				+ "before using them.\r\n\r\n"
				+ string.Format("uploaded: {0}\r\n", upload_date == null ? "-" : upload_date.ToString())
				+ string.Format("expires: {0}\r\n", expire_date == null ? "-" : expire_date.ToString());
			Controls.Add(terms);

			agree_button = new Button();
			agree_button.Text = "Agree";
			agree_button.Location = new Point(330, 320);
			agree_button.Size = new Size(85, 28);
			agree_button.Click += agree_button_Click;
			Controls.Add(agree_button);

			disagree_button = new Button();
			disagree_button.Text = "Disagree";
			disagree_button.Location = new Point(425, 320);
			disagree_button.Size = new Size(85, 28);
			disagree_button.Click += disagree_button_Click;
			Controls.Add(disagree_button);
			// Enter triggers Agree and Escape triggers Disagree, and the initial focus is on
			// Agree.
			AcceptButton = agree_button;
			CancelButton = disagree_button;
			ActiveControl = agree_button;
		}

		private void agree_button_Click(object sender, EventArgs e) {
			agreed = true;
			Close();
		}

		private void disagree_button_Click(object sender, EventArgs e) {
			agreed = false;
			Close();
		}
	}
}
