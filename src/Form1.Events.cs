/*
 * Holds the simulator's evaluation helpers and the main form's event handlers. test_wire_value
 * walks a module tree, copying finished values inward through each inport, recursing into each
 * node and submodule, then copying finished results outward through each outport. clock_module
 * walks the same tree and clocks the left wire of each node. eval_node combines a node's
 * right-hand wire values by its operator code. The handlers route buttons, menu items and radio
 * buttons to the compile, timing, check, file and display routines, and most of them first require
 * license_test(false) to pass.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace BELVIFEN
{
public partial class Form1 : Form
{
	/// <summary>
	/// Propagates done values across module boundaries in one pass. Inports are copied first so
	/// that nodes and submodules see fresh inputs. Outports are copied last so that results
	/// computed below become visible to the parent. The result is the OR of the node and submodule
	/// calls; the port copies never change it, so a module with no nodes or submodules returns
	/// false.
	/// </summary>
	public bool test_wire_value(Module module, IndentedList list, StreamWriter file)
	{
		bool rr = false;

		foreach(WirePair iw in module.inports)
		{
			if(iw.external.done)
			{
				iw.local.value = iw.external.value;
				iw.local.done = true;
			}
		} //foreach(WirePair iw in module.inports)

		foreach(Node node in module.nodes)
		{
			// The non-short-circuit | keeps every node evaluated even after an earlier one has
			// returned true.
			rr = rr | test_wire_value(node, list, file);
		} //foreach(Node node in module.nodes)

		foreach(Module submodule in module.modules)
		{
			rr = rr | test_wire_value(submodule, list, file);
			//recursive
		} //foreach(Module submodule in module.modules)

		foreach(WirePair ow in module.outports)
		{
			// Outports whose external side is null are left untouched.
			if(ow.local.done && ow.external != null)
			{
				ow.external.value = ow.local.value;
				ow.external.done = true;
			}
		} //foreach(WirePair ow in module.outports)
		return rr;
	} // public Boolean test_wire_value( module, list, file)

	/// <summary>
	/// Clocks the left wire of every node in this module before recursing, so an outer module's
	/// nodes are clocked before those of its submodules. Nodes without a left wire are skipped.
	/// </summary>
	public void clock_module(Module module)
	{
		Node node = null;
		Module submodule = null;

		foreach(Node cur_node in module.nodes)
		{
			node = cur_node;
			if(node.left_wire != null) 
			{
				node.left_wire.clock();
			}
		} //foreach(Node cur_node in module.nodes)

		foreach(Module cur_submodule in module.modules)
		{
			submodule = cur_submodule;
			clock_module(submodule); 
			//recursive
		} //foreach(Module cur_submodule in module.modules)
	} // public void clock_module(module)

	/// <summary>
	/// Reports whether a wire can be treated as settled. Null and zero-width wires count as
	/// settled, and so does a wire already marked done. A wire fed by an inport defers to its wire
	/// pair, following the external side when io is set and the local side otherwise, one depth
	/// level deeper per call. Any other wire is settled only when its source is done.
	/// </summary>
	public bool set_wire_done(Wire wire, IndentedList list, int depth)
	{
	// 03/08/13
		if( wire == null || (wire.width == 0 && wire.bias == 0) || 
							wire.width == 0)
		{
			return(true);
		}
		else if(wire.done)
		{
			return(true);
		}
		else if(wire!= null && wire.inport != null)
		{
			WirePair wp;
			wp = wire.inport;
			if(wp.io)
			{
				return( set_wire_done(wp.external, list, depth+1) );
			}
			else
			{
				return( set_wire_done(wp.local, list, depth+1) );
			}
		}
		else if( wire.src != null && wire.src.done)
		{
			return true;
		}
		else
		{
			return false;
		}
	} //bool set_wire_done(wire)

	/// <summary>
	/// Evaluates every right-hand wire once, recording its value and width, then combines them by
	/// the node's operator. Each case reads as many right wires as its operator takes, so the node
	/// must supply that many. The old form and any unmatched operator leave the result at 0.
	/// </summary>
	public Int64 eval_node(Node node, IndentedList list, StreamWriter file)
	// 03/08/13
	{
		Int64 rc=0;
		Int64[] val=null;
		int[] width = null;
		int i;
		ModWire mwire;
		mwire = null;

		val = new Int64[node.right_wires.Count];
		width = new int[node.right_wires.Count];
		string[] right_wire_name = new string[node.right_wires.Count];

		for(i=0; i<node.right_wires.Count; i++)
		{
			mwire = node.right_wires[i];
			val[i] = mwire.eval( list);
			width[i] = mwire.mod_width;
		}

		switch(node.ope)
		{
		case MWire.OLD:
			list.Add("*** error(eval_node): old form node");
			break;
		case MWire.NOP:
			rc = val[0];
			break;
		case MWire.ADD2:
			// Arithmetic is done on 64-bit signed values; no masking to any width is applied here.
			rc = val[0] + val[1];
			break;
		case MWire.SUB2:
			rc = val[0] - val[1];
			break;
		case MWire.MUL2:
			rc = val[0] * val[1];
			break;
		case MWire.AND2:
			// Width mismatches are only logged to the list; evaluation still continues and treats
			// any nonzero value as true, returning 0 or 1.
			if(width[0] != 1)
			{
				list.Add(string.Format("*** error(eval_node.and1): right wire({0}) width({1}) != 1", 
				node.right_wires[0].wire, width[0]));
			}
			if(width[1] != 1)
			{
				list.Add(string.Format("*** error(eval_node.and2): right wire({0}) width({1}) != 1", 
				node.right_wires[1].wire, width[1]));
			}
			if( val[0] != 0 && val[1] != 0)
			{
				rc = 1;
			}
			else
			{
				rc = 0;
			}
			break;
		case MWire.OR2:
			if(width[0] != 1)
			{
				list.Add(string.Format("*** error(eval_node.or1): right wire({0}) width({1}) != 1", 
				node.right_wires[0].wire, width[0]));
			}
			if(width[1] != 1)
			{
				list.Add(string.Format("*** error(eval_node.or2): right wire({0}) width({1}) != 1", 
				node.right_wires[1].wire, width[1]));
			}
			if( val[0] == 0 && val[1] == 0)
			{
				rc = 0;
			}
			else
			{
				rc = 1;
			}
			break;
		case MWire.EXOR2:
			if(width[0] != 1)
			{
				list.Add(string.Format("*** error(eval_node.exor1): right wire({0}) width({1}) != 1", 
				node.right_wires[0].wire, width[0]));
			}
			if(width[1] != 1)
			{
				list.Add(string.Format("*** error(eval_node.exor2): right wire({0}) width({1}) != 1", 
				node.right_wires[1].wire, width[1]));
			}
			// Each operand is first reduced to a flag (zero gives 1, nonzero gives 0), so 5 and 0
			// give 0 versus 1 and a result of 1, while 5 and 3 both give 0 and a result of 0.
			if( (val[0] == 0 ? 1 : 0) != (val[1] == 0 ? 1 : 0))
			{
				rc = 1;
			}
			else
			{
				rc = 0;
			}
			break;
		case MWire.IF3:
			if(width[0] != 1)
			{
				list.Add(string.Format("*** error(eval_node.if): right wire({0}) width({1}) != 1", 
				node.right_wires[0].fstr(list), width[0]));
				list.Add(right_wire_name[0]);
			}
			// Selector: a nonzero first wire picks the second wire's value, and zero picks the
			// third.
			if(val[0] != 0)
			{
				rc = val[1];
			}
			else
			{
				rc = val[2];
			}
			break;
		case MWire.CONCAT2:
		{
			ulong uval;
			// The second value is ANDed with Module1.mask of its own width and converted to
			// unsigned. The first value is scaled by Uty.exp2 of that width through Uty.mul_val
			// before the two are added, so the second wire's width sets how far the first is
			// shifted.
			uval = Uty.conv_su(val[1] & Module1.mask(width[1]));
			rc =  Uty.mul_val(val[0],Uty.exp2(width[1]), dummy_module) + (Int64)uval;
			break;
		}
		}
		return rc;
	} //long eval_node(node, list, file)

	public string make_header(string code)
	{
		string temp;
		// Builds the header by concatenating Uty.header1, header2 and header3 in that order.
		temp = Uty.header1 + Uty.header2 + Uty.header3;
		return temp;
	}

	/// <summary>
	/// Exit button: when a top design is named, it asks whether to save. Cancel aborts the exit,
	/// Yes saves everything first, and No just proceeds. The check file is closed before the form.
	/// </summary>
	private void button3_Click(object sender, EventArgs e)
	{
		DialogResult res;
		if(top_name != null && top_name != "")
		{
            res = MessageBox.Show("save current data?",
                      top_name,
                      MessageBoxButtons.YesNoCancel);
			if(res == DialogResult.Cancel)
			{
				return;
			}
			else if(res == DialogResult.Yes)
			{
				save_all(top_name);
			}
		}
		if(chkfile != null)
		{
			chkfile.Close();
		}
		Close();
	}

	/// <summary>
	/// Recompile: clears the error list, both error collections and every generated text, so output
	/// from a previous run cannot mix with new results.
	/// </summary>
	private void button5_Click(object sender, EventArgs e)
	{
		if(!license_test(false))
		{
			return;
		}
		listBox1.Visible = false;
		listBox1.Items.Clear();
		compile_errors.Clear();
		coder_errors.Clear();
		list.Clear();
		node_text = "";
		log_text = "";
		vlog_text = "";
		func_text = "";
		// When the editor is showing the source, its edited text is copied back into mhdl_text
		// first, so compile1 sees the edits.
		if(disp_text == "mhdl")
		{
			mhdl_text = textBox1.Text;
		}
		compile1();
	} //button5_Click()

	private void button1_Click(object sender, EventArgs e)
	{
		string open_name;
		if(!license_test(false))
		{
			return;
		}
		// When open_file returns null, the handler returns and leaves the current design and view
		// unchanged.
		open_name = open_file();
		if(open_name != null)
		{
			mhdl_text = open_name;
		}
		else
		{
			return;
		}
		
		disp_text = "";
		disp("mhdl");
		ready_mhdl();
	}

	/// <summary>
	/// Each radio-button handler acts only when its button becomes checked; the change event fired
	/// by the button being unselected is ignored.
	/// </summary>
	private void radioButton1_CheckedChanged(object sender, EventArgs e)
	{
		if(radioButton1.Checked )
		{
			disp("mhdl");
		}
	}

	private void radioButton7_CheckedChanged(object sender, EventArgs e)
	{
		if(radioButton7.Checked )
		{
			disp("func");
		}
	}

	private void radioButton3_CheckedChanged(object sender, EventArgs e)
	{
		if(radioButton3.Checked )
		{
			disp("node");
		}
	}

	private void radioButton4_CheckedChanged(object sender, EventArgs e)
	{
		if(radioButton4.Checked )
		{
			disp("vlog");
		}
	}

	private void radioButton2_CheckedChanged(object sender, EventArgs e)
	{
		if(radioButton2.Checked )
		{
			disp("csv");
		}
	}

	private void radioButton5_CheckedChanged(object sender, EventArgs e)
	{
		if(radioButton5.Checked )
		{
			disp("log");
		}
	}

	private void newNToolStripMenuItem_Click(object sender, EventArgs e)
	{
		if(!license_test(false))
		{
			return;
		}
		new_data();
	}

	private void openOToolStripMenuItem_Click(object sender, EventArgs e)
	{
		button1_Click(sender, e);
	}

	private void saveSToolStripMenuItem_Click(object sender, EventArgs e)
	{
		if(!license_test(false))
		{
			return;
		}
		save_file(top_name);
	}
	private void saveAsAToolStripMenuItem_Click(object sender, EventArgs e)
	{
		if(!license_test(false))
		{
			return;
		}
		save_file("");
	}

	/// <summary>
	/// Unlike the exit button, the menu exit offers only Yes or No, so exiting cannot be cancelled
	/// here.
	/// </summary>
	private void exitXToolStripMenuItem_Click(object sender, EventArgs e)
	{
		if(top_name != null && top_name != "")
		{
            if(MessageBox.Show("save current data?", top_name, MessageBoxButtons.YesNo) == DialogResult.Yes)
			{
				save_all(top_name);
			}
		}
		Close();
	}

	private void compileCToolStripMenuItem_Click(object sender, EventArgs e)
	{
		button5_Click(sender, e);
	}

	private void timingTToolStripMenuItem_Click(object sender, EventArgs e)
	{
		button4_Click(sender, e);
	}

	private void checkKToolStripMenuItem_Click(object sender, EventArgs e)
	{
		button2_Click(sender, e);
	}

	private void cutXToolStripMenuItem_Click(object sender, EventArgs e)
	{
		 textBox1.Cut();
	}
	private void copyCToolStripMenuItem_Click(object sender, EventArgs e)
	{
		 textBox1.Copy();
	}

	private void pasteVToolStripMenuItem_Click(object sender, EventArgs e)
	{
		 textBox1.Paste();
	}
	private void selectAllAToolStripMenuItem_Click(object sender, EventArgs e)
	{
		 textBox1.SelectAll();
	}

	private void environEToolStripMenuItem_Click(object sender, EventArgs e)
	{
		eedit = new EivironEditor(eiviron);
		eedit.ShowDialog();
	}

	private void mhToolStripMenuItem_Click(object sender, EventArgs e)
	{
		disp("mhdl");
	}

	private void procPToolStripMenuItem_Click(object sender, EventArgs e)
	{
		disp("func");
	}

	/// <summary>
	/// The view menu items map to display modes as follows: the Verilog item shows "node", the log
	/// item "vlog", the first csv item "log" and the second csv item "csv".
	/// </summary>
	private void verilogVToolStripMenuItem_Click(object sender, EventArgs e)
	{
		disp("node");
	}

	private void logLToolStripMenuItem_Click(object sender, EventArgs e)
	{
		disp("vlog");
	}

	private void csvCToolStripMenuItem_Click(object sender, EventArgs e)
	{
		disp("log");
	}

	private void csvCToolStripMenuItem1_Click(object sender, EventArgs e)
	{
		disp("csv");
	}

	private void lisenceLToolStripMenuItem_Click(object sender, EventArgs e)
	{
		// ShowDialog blocks until the license dialog closes, after which its agreed flag is copied
		// into the form.
		agree = new Agree(@upload_date, @expire_date);
		agree.ShowDialog();
		agreed = agree.agreed;
	}

	private void Form1_Shown(object sender, EventArgs e)
	{
	}
	private void helpHToolStripMenuItem2_Click(object sender, EventArgs e)
	{
		Manual man = null;
		man = new Manual();
		man.Show();
	}

	private void versionVToolStripMenuItem_Click(object sender, EventArgs e)
	{
		HelpWindow hw = null;
		hw = new HelpWindow(0, expire_date);
		hw.Show();
	}

	/// <summary>
	/// Editor shortcuts: Ctrl+A selects all, and Ctrl+S saves under the current top name without
	/// the license check that the menu save performs.
	/// </summary>
	private void textBox1_KeyDown(object sender, KeyEventArgs e)
	{
		if(e.Control && e.KeyCode == Keys.A)
		{
			textBox1.SelectAll();
		}
		else if(e.Control && e.KeyCode == Keys.S)
		{
			save_file(top_name);
		}

	}

	private void button4_Click(object sender, EventArgs e)
	{
		if(!license_test(false))
		{
			return;
		}

        timing();
		// The node report starts from the first module under dummy_module, so timing must leave at
		// least one module there.
		node_text = "after timing\r\n" + node_report(dummy_module.modules[0], 0);
	}

	private void button2_Click(object sender, EventArgs e)
	{
		if(!license_test(false))
		{
			return;
		}
        checker();
	}

	private void Form1_Resize(object sender, EventArgs e)
	{
		set_disp();
	}
	private void helpHToolStripMenuItem1_Click(object sender, EventArgs e)
	{
	}
	private void timer1_Tick(object sender, EventArgs e)
	{
	}

	private void Form1_Validated(object sender, EventArgs e)
	{
	}

	private void Form1_Paint(object sender, PaintEventArgs e)
	{
	}

	/// <summary>
	/// Slides the three banner labels left one pixel per tick, keeping their offsets of 0, 85 and
	/// 225 from top_pos. The timer stops once top_pos drops below 150, and the labels still move on
	/// that last tick.
	/// </summary>
	private void timer1_Tick_1(object sender, EventArgs e)
	{
		top_pos = top_pos - 1;
		if(top_pos < 150)
		{
			timer1.Enabled = false;
		}
		Point p;
		p = new Point(top_pos, 3);
		label3.Location = p;
		p = new Point(top_pos + 85, 1);
		label1.Location = p;
		p = new Point(top_pos + 225, 3);
		label2.Location = p;
	}

	private void Form1_Activated(object sender, EventArgs e)
	{
	}

	/// <summary>
	/// Opens the splitter to 130 pixels when the error list is shown and collapses it to 0 when the
	/// list is hidden.
	/// </summary>
	private void listBox1_VisibleChanged(object sender, EventArgs e)
	{
		int each;
		if(listBox1.Visible )
		{
			each = 130;
		}
		else
		{
			each = 0;
		}
		splitContainer1.SplitterDistance = each;
	}

	/// <summary>
	/// Jumps the editor to the source line of the selected error, switching to the source view
	/// first if needed. The error's level serves as a line count: the loop below skips that many
	/// newlines, so level 2 leaves i just past the second newline, at the start of the third line.
	/// A selection outside the error range uses level 0, the first line.
	/// </summary>
	private void listBox1_SelectedIndexChanged(object sender, EventArgs e)
	{
		int i, j, max_err, lev, yet;
		if(disp_text != "mhdl")
		{
			disp("mhdl");
		}
		max_err = compile_errors.err_msgs.Count;
		yet = listBox1.SelectedIndex;
		if(yet >=0 && yet < max_err)
		{
			lev = compile_errors.err_msgs[yet].level;
		}
		else
		{
			lev = 0;
		}
		i = 0;
		for(j = lev; j > 0 && i < textBox1.Text.Length; i ++)
		{
			if(this.textBox1.Text[i] == '\n')
			{
				j--;
			}
		}
		textBox1.SelectionStart = i;
		// j keeps the line start while the scan searches for the next newline. The selection runs
		// from j up to that newline; at the end of the text it stops at the last character's index
		// instead.
		j = i;
		i++;
		for(; i < textBox1.Text.Length; i++)
		{
			if(this.textBox1.Text[i] == '\n')
			{
				break;
			}
		}
		if(i >= textBox1.Text.Length)
		{
			i = textBox1.Text.Length - 1;
		}
		if(i > j)
		{
			textBox1.SelectionLength = i - j;
		}
		textBox1.ScrollToCaret();
		textBox1.Focus();
	}

	private void splitContainer1_SplitterMoved(object sender, SplitterEventArgs e)
	{
	}
	private void webWToolStripMenuItem_Click(object sender, EventArgs e)
	{
	}

	private void informationIToolStripMenuItem_Click(object sender, EventArgs e)
	{
		CM cm = null;
		cm = new CM("http://vendor.example/", 880);
		cm.Show();
	}

	/// <summary>
	/// The hover and leave handlers toggle the button between red on white and blue on aqua.
	/// </summary>
	private void button6_MouseHover(object sender, EventArgs e)
	{
		Color col;
		button6.ForeColor = Color.Red;
		col = Color.White;
		this.button6.BackColor = col;
	}

	private void button6_MouseLeave(object sender, EventArgs e)
	{
		Color col;
		button6.ForeColor = Color.Blue;
		col = Color.Aqua;
		this.button6.BackColor = col;
	}

	private void button6_Click(object sender, EventArgs e)
	{
		CM cm = null;
		cm = new CM("http://vendor.example/jp/CSCM/cscm2.shtml", 880);
		cm.Show();
	}

	private void button7_MouseHover(object sender, EventArgs e)
	{
		Color col;
		button7.ForeColor = Color.Red;
		col = Color.White;
		this.button7.BackColor = col;
	}

	private void button7_MouseLeave(object sender, EventArgs e)
	{
		Color col;
		button7.ForeColor = Color.Blue;
		col = Color.Aqua;
		this.button7.BackColor = col;
	}

	private void button7_Click(object sender, EventArgs e)
	{
		CM cm = null;
		cm = new CM("http://vendor.example/jp/CSCM/cscm3.shtml", 880);
		cm.Show();
	}

	/// <summary>
	/// Clicking the panel or label2 calls erase_cm.
	/// </summary>
	private void panel2_Click(object sender, EventArgs e)
	{
		erase_cm();
	}

	private void label2_Click(object sender, EventArgs e)
	{
		erase_cm();
	}
	private void button2_MouseClick(object sender, MouseEventArgs e)
	{
		textBox1.Text = e.Button.ToString();
	}

	/// <summary>
	/// When disposing, ew() runs inside try so that base disposal still happens if it throws.
	/// Otherwise only the base is disposed.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
		if(disposing)
		{
			try {
				ew();
			}
			finally {
				base.Dispose(true);
			}
		}
		else
		{
			base.Dispose(false);
		}
	}
}
}
