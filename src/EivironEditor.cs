/*
 * Builds a dialog with one labelled row per setting, filled from the Eiviron object passed in. The
 * rows are placed top to bottom by a shared row counter, so the order of calls in the constructor
 * is the order on screen. Nothing is written to the object until OK is pressed, and then every
 * field is replaced from its control.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BELVIFEN {
	/// <summary>
	/// Edits the settings that Eiviron.read reads, in the same order. OK writes them back and
	/// recomputes const_mul_limit and near_zero as read does; Cancel leaves them as they were.
	/// </summary>
	public class EivironEditor : Form {
		/// <summary>
		/// The caller's own object, edited in place, so the caller sees the new values through its
		/// existing reference.
		/// </summary>
		private Eiviron eiviron;
		private TextBox limit_delay;
		private TextBox add_sub_delay;
		private CheckBox use_logic_mul;
		private TextBox mul_delay;
		private TextBox const_mul_bits;
		private TextBox and_or_delay;
		private TextBox if_delay;
		private TextBox noise_bits;
		private CheckBox nan_wire;
		private TextBox nan_result;
		private TextBox checker_cases;
		private CheckBox reduce_let;
		private CheckBox trans_max;
		private Button ok_button;
		private Button cancel_button;
		/// <summary>
		/// Rows added so far. Each add_text or add_check call places its control at 28 * row and
		/// then increments it. After the constructor's 13 rows it positions the buttons and sizes
		/// the window.
		/// </summary>
		private int row;

		public EivironEditor(Eiviron eiviron) {
			this.eiviron = eiviron;
			Text = "Environment";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterParent;
			row = 0;
			limit_delay = add_text("limit delay", eiviron.limit_delay.ToString());
			add_sub_delay = add_text("add/sub delay", eiviron.add_sub_delay.ToString());
			use_logic_mul = add_check("use logic multiplier", eiviron.use_logic_mul);
			mul_delay = add_text("mul delay", eiviron.mul_delay.ToString());
			const_mul_bits = add_text("const mul bits", eiviron.const_mul_bits.ToString());
			and_or_delay = add_text("and/or delay", eiviron.and_or_delay.ToString());
			if_delay = add_text("if delay", eiviron.if_delay.ToString());
			noise_bits = add_text("noise bits", eiviron.noise_bits.ToString());
			nan_wire = add_check("nan wire", eiviron.nan_wire);
			nan_result = add_text("nan result (0, 1, -1)", eiviron.nan_result.ToString());
			checker_cases = add_text("checker cases", eiviron.checker_cases.ToString());
			reduce_let = add_check("reduce let", eiviron.reduce_let);
			trans_max = add_check("trans max", eiviron.trans_max);

			ok_button = new Button();
			ok_button.Text = "OK";
			// With 13 rows, both buttons sit at y = 12 + 13 * 28 = 376.
			ok_button.Location = new Point(150, 12 + row * 28);
			ok_button.Click += ok_button_Click;
			Controls.Add(ok_button);
			cancel_button = new Button();
			cancel_button.Text = "Cancel";
			cancel_button.Location = new Point(240, 12 + row * 28);
			// This DialogResult closes the modal dialog without any handler, so no value is
			// written back.
			cancel_button.DialogResult = DialogResult.Cancel;
			Controls.Add(cancel_button);
			AcceptButton = ok_button;
			CancelButton = cancel_button;
			// This leaves room for the button row under the last field: 50 + 13 * 28 = 414 for 13
			// rows.
			ClientSize = new Size(330, 50 + row * 28);
		}

		private TextBox add_text(string name, string value) {
			Label label = new Label();
			label.Text = name;
			// The label sits 4 pixels below the box's top so its text lines up with the box to its
			// right.
			label.Location = new Point(10, 14 + row * 28);
			label.Size = new Size(160, 20);
			Controls.Add(label);
			TextBox box = new TextBox();
			box.Text = value;
			box.Location = new Point(180, 10 + row * 28);
			box.Size = new Size(140, 22);
			Controls.Add(box);
			row++;
			return box;
		}

		private CheckBox add_check(string name, bool value) {
			CheckBox box = new CheckBox();
			box.Text = name;
			box.Checked = value;
			// A check box carries its own text, so no separate label is added and it spans the
			// full row.
			box.Location = new Point(10, 10 + row * 28);
			box.Size = new Size(300, 22);
			Controls.Add(box);
			row++;
			return box;
		}

		private void ok_button_Click(object sender, EventArgs e) {
			eiviron.limit_delay = Uty.str2f(limit_delay.Text);
			eiviron.add_sub_delay = Uty.str2f(add_sub_delay.Text);
			eiviron.use_logic_mul = use_logic_mul.Checked;
			eiviron.mul_delay = Uty.str2f(mul_delay.Text);
			eiviron.const_mul_bits = Uty.str2int(const_mul_bits.Text);
			// This depends on the const_mul_bits value stored just above, so it must come after
			// that line. The near_zero update follows noise_bits for the same reason.
			eiviron.const_mul_limit = Uty.exp2(eiviron.const_mul_bits);
			eiviron.and_or_delay = Uty.str2f(and_or_delay.Text);
			eiviron.if_delay = Uty.str2f(if_delay.Text);
			eiviron.noise_bits = Uty.str2int(noise_bits.Text);
			eiviron.near_zero = Uty.exp2(eiviron.noise_bits);
			eiviron.nan_wire = nan_wire.Checked;
			eiviron.nan_result = Uty.str2int(nan_result.Text);
			eiviron.checker_cases = Uty.str2int(checker_cases.Text);
			eiviron.reduce_let = reduce_let.Checked;
			eiviron.trans_max = trans_max.Checked;
			// Setting OK here makes ShowDialog report OK, and Close then ends the dialog.
			DialogResult = DialogResult.OK;
			Close();
		}
	}
}
