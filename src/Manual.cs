/*
 * Builds in code a window holding a read-only monospaced text box that fills the form and shows a
 * fixed help text about the commands, views and source directives.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BELVIFEN {
	/// <summary>
	/// Shows a short manual of the window and of the mhdl directives.
	/// </summary>
	public class Manual : Form {
		private TextBox text;

		public Manual() {
			Text = "Manual";
			ClientSize = new Size(640, 480);
			text = new TextBox();
			text.Multiline = true;
			text.ReadOnly = true;
			text.ScrollBars = ScrollBars.Both;
			// Word wrap is off so each aligned help line stays on one line, and the scroll bars
			// set above reach long lines.
			text.WordWrap = false;
			// Docking to Fill makes the text box follow the window when it is resized.
			text.Dock = DockStyle.Fill;
			// A monospaced font keeps the space-padded columns of the text aligned.
			text.Font = new Font(FontFamily.GenericMonospace, 10F);
			// Lines end in CR LF pairs, which a multiline Windows text box needs to show line
			// breaks.
			text.Text = "Manual\r\n\r\n"
				+ "Open       reads an mhdl source (File - Open or the Open button).\r\n"
				+ "Compile    turns the source into the func, node and Verilog views; errors are\r\n"
				+ "           listed above the text, a click on one selects its source line.\r\n"
				+ "Timing     inserts registers where a path exceeds the limit delay.\r\n"
				+ "Check      runs test vectors and shows them in the csv view.\r\n"
				+ "Save       writes the view shown now; Save As asks for the name.\r\n"
				+ "Exit       offers to save all views first.\r\n"
				+ "View       mhdl, func, node, verilog, log and csv.\r\n"
				+ "Edit       cut, copy, paste, select all, and the environment settings\r\n"
				+ "           (delays, multiplier, noise bits, NaN handling, checker cases).\r\n\r\n"
				+ "Directives in the source\r\n"
				+ "# entry name          the procedure to compile\r\n"
				+ "# inport name props   properties of an input: man(min,max,bias),\r\n"
				+ "                      man_delay(clock,logic), exp(min,max,bias), exp_delay,\r\n"
				+ "                      of, uf, nan (each may take (0) or (1)), of_delay,\r\n"
				+ "                      uf_delay, nan_delay, and e for an uncertain value\r\n"
				+ "# nonstop             compile without asking for the entry and inputs\r\n\r\n"
				+ "Without these, Compile opens the entry editor to ask for them.\r\n"
				+ "New, Open, Save, Save As, Compile, Timing and Check need a valid license.\r\n";
			Controls.Add(text);
		}
	}
}
