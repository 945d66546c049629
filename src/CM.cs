using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

namespace BELVIFEN {
	/// <summary>
	/// A window of the given width that shows an address; a click on it opens the address in
	/// the browser.
	/// </summary>
	public class CM : Form {
		private LinkLabel link;
		private string url;

		public CM(string url, int width) {
			this.url = url;
			Text = "Information";
			ClientSize = new Size(width, 80);
			link = new LinkLabel();
			link.Text = url;
			link.Location = new Point(12, 30);
			link.Size = new Size(width - 24, 20);
			link.LinkClicked += link_LinkClicked;
			Controls.Add(link);
		}

		private void link_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) {
			try {
				Process.Start(url);
			} catch (Exception ex) {
				MessageBox.Show("could not open " + url + ": " + ex.Message, Text);
			}
		}
	}
}
