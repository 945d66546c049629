using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace BELVIFEN {
	/// <summary>
	/// Opened by CompileCommons.make when the source names no entry, has no #nonstop, or leaves an
	/// input without #inport. The user picks the entry procedure and may give each input the
	/// properties that follow the name in "# inport name ..." (an empty box keeps what #inport
	/// gave, or a plain input). OK sets the entry and the input links and calls set_inports;
	/// Cancel, or closing the window, leaves no entry, so the compile stops.
	/// </summary>
	public class EntryEditor : Form {
		private CompileCommons compile_commons;
		private List<Proc> procs;
		private ComboBox entry_box;
		private Panel inport_panel;
		private List<TextBox> prop_boxes;
		private Button ok_button;
		private Button cancel_button;

		public EntryEditor(Proc root, CompileCommons compile_commons, Eiviron eiviron, IndentedList list) {
			this.compile_commons = compile_commons;
			Text = "Entry";
			ClientSize = new Size(480, 360);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterParent;

			Label label = new Label();
			label.Text = "entry";
			label.Location = new Point(10, 14);
			label.Size = new Size(60, 20);
			Controls.Add(label);
			entry_box = new ComboBox();
			entry_box.DropDownStyle = ComboBoxStyle.DropDownList;
			entry_box.Location = new Point(80, 10);
			entry_box.Size = new Size(390, 22);
			Controls.Add(entry_box);

			inport_panel = new Panel();
			inport_panel.AutoScroll = true;
			inport_panel.Location = new Point(10, 44);
			inport_panel.Size = new Size(460, 270);
			Controls.Add(inport_panel);
			prop_boxes = new List<TextBox>();

			ok_button = new Button();
			ok_button.Text = "OK";
			ok_button.Location = new Point(300, 324);
			ok_button.Click += ok_button_Click;
			Controls.Add(ok_button);
			cancel_button = new Button();
			cancel_button.Text = "Cancel";
			cancel_button.Location = new Point(390, 324);
			cancel_button.Click += cancel_button_Click;
			Controls.Add(cancel_button);
			AcceptButton = ok_button;
			CancelButton = cancel_button;

			procs = new List<Proc>();
			if (root.alloc_procs.Count != 0) procs.Add(root);
			add_procs(root);
			int sel = 0;
			for (int i = 0; i < procs.Count; i++) {
				entry_box.Items.Add(procs[i].name);
				if (procs[i] == compile_commons.proc_entry || procs[i].name == compile_commons.entry) sel = i;
			}
			entry_box.SelectedIndexChanged += entry_box_SelectedIndexChanged;
			if (procs.Count != 0) entry_box.SelectedIndex = sel;
		}

		private void add_procs(Proc proc) {
			foreach (Proc child in proc.children) {
				procs.Add(child);
				add_procs(child);
			}
		}

		/// <summary>
		/// One row per input of the chosen procedure: its name and a box for its properties.
		/// </summary>
		private void entry_box_SelectedIndexChanged(object sender, EventArgs e) {
			inport_panel.Controls.Clear();
			prop_boxes.Clear();
			int row = 0;
			foreach (Var v in procs[entry_box.SelectedIndex].inports) {
				Label name = new Label();
				name.Text = v.name;
				name.Location = new Point(0, 4 + row * 28);
				name.Size = new Size(110, 20);
				inport_panel.Controls.Add(name);
				TextBox box = new TextBox();
				box.Location = new Point(115, row * 28);
				box.Size = new Size(320, 22);
				inport_panel.Controls.Add(box);
				prop_boxes.Add(box);
				row++;
			}
		}

		private void ok_button_Click(object sender, EventArgs e) {
			if (procs.Count == 0) {
				MessageBox.Show("no procedure to enter", "entry");
				return;
			}
			Form1 form = null;
			foreach (Form f in Application.OpenForms) {
				if (f is Form1) form = (Form1)f;
			}
			Errors errors = new Errors();
			Proc entry = procs[entry_box.SelectedIndex];
			for (int i = 0; i < entry.inports.Count; i++) {
				string name = entry.inports[i].name;
				Link link = compile_commons.inlinks.Find(l => l.name == name);
				if (prop_boxes[i].Text.Trim() == "" && link != null) continue;
				compile_commons.inlinks.Remove(link);
				link = new Link(name, null);
				link.certain = true;
				compile_commons.inlinks.Add(link);
				if (prop_boxes[i].Text.Trim() != "" && form != null) {
					string[] tokens = Regex.Split(Regex.Replace(prop_boxes[i].Text, @"([(),+-])", " $1 ").Trim(), @"\s+");
					form.set_link_prop(link, tokens, 0, entry.ln, errors);
				}
			}
			if (errors.errors != 0) {
				MessageBox.Show(errors.err_msgs[0].str, "entry");
				return;
			}
			compile_commons.entry = entry.name;
			compile_commons.proc_entry = entry;
			compile_commons.set_inports(entry);
			DialogResult = DialogResult.OK;
			Close();
		}

		private void cancel_button_Click(object sender, EventArgs e) {
			DialogResult = DialogResult.Cancel;
			Close();
		}

		protected override void OnFormClosed(FormClosedEventArgs e) {
			if (DialogResult != DialogResult.OK) compile_commons.proc_entry = null;
			base.OnFormClosed(e);
		}
	}
}
