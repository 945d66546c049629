/*
 * Simplifies a module's netlist by removing plain assignment nodes, and manages the main window's
 * editor views, menus, file saving and loading, and error list. reduce_let runs two phases on each
 * module and then on every sub-module. First it merges the destination wire of an unmodified
 * wire-to-wire assignment into its source's readers. Then it rewrites each reader of an
 * assignment's destination wire to read the source directly, and drops assignments that nothing
 * reads any more. The UI methods share the per-view texts (mhdl_text, func_text, node_text,
 * vlog_text, log_text), the disp_text view key and top_name. The current view's edits are copied
 * from textBox1 into its text before that view is saved or switched away from.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BELVIFEN
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Rewrites module.nodes and the wires it references in place, then recurses into
        /// module.modules; diagnostics are appended to list.
        /// </summary>
        public void reduce_let(Module module, IndentedList list)
        {
            int w, i = 0;
            bool changed = false;
            Node del = null;
            // Phase one removes one assignment per pass and restarts, because the scan below is a
            // foreach over module.nodes and the node can only be removed after it ends.
            do
            {
                del = null;
                foreach (Node nd in module.nodes)
                {
                    // Only nodes with ope 1 are treated as assignments; their source is
                    // right_wires[0].
                    if (nd.ope != 1)
                    {
                        continue;
                    }
                    ModWire left = nd.right_wires[0];
                     // A constant source (no wire) is left to phase two.
                     if (left.wire == null) continue;
                    if (nd.left_wire.bias != 0) continue;
                    // The source must be a whole, unmodified wire: no operator, not, neg or
                    // slicing fields, and its wire must not be driven by an io inport.
                    if (left.ope != 0 || left.not || left.neg|| 
                        left.st_left != 0 || left.st_right != 0 || left.lg_left != 0 || left.lg_right != 0 || 
                        (left.wire.inport != null && left.wire.inport.io)) continue;
                    // Any outport of the source wire that is not io blocks the merge, so only
                    // wires whose outports are all io, or that have none, are absorbed.
                    bool usedio = false;
                    foreach (WirePair pp in left.wire.outports) {
                        if (!pp.io) usedio = true;
                    }
                    if (usedio) continue;

                    // From here the source wire left.wire is replaced everywhere by this node's
                    // destination wire, del.left_wire.
                    del = nd;
                    foreach (Node nd2 in module.nodes)
                    {
                        if (nd2 == del) continue;
                        if (nd2.left_wire == null) continue;
                        // Nodes that drive the source wire are redirected to drive the destination
                        // wire instead.
                        if (nd2.left_wire == left.wire)
                        {
                            nd2.left_wire = del.left_wire;
                        }
                        // Nodes without right_wires are only reported in list and are not scanned
                        // for readers.
                        if (nd2 == null || nd2.right_wires == null)
                        {
                            if (nd2 == null) list.Add("node2 is null");
                            else if (nd2.left_wire == null || nd2.right_wires == null)
                            {
                                if (nd2.left_wire == null) list.Add("node2 has no left_wire");
                                if (nd2.right_wires == null) list.Add("node2 has no right_wires");
                            }
                            else list.Add(string.Format("node2({0})", nd2));
                        }
                        else foreach (ModWire rt in nd2.right_wires)
                            {
                                // Readers keep their own modifiers; only the wire they name
                                // changes.
                                if (rt.wire == left.wire)
                                {
                                    rt.wire = del.left_wire;
                                }
                            }
                    }
                    // Sub-module port bindings to the source wire are moved too, so the
                    // sub-modules connect to the surviving wire.
                    foreach (Module md2 in module.modules) {
                        foreach (WirePair port in md2.inports) {
                            if (port.external == left.wire) {
                                port.external = del.left_wire;
                            }
                        }
                        foreach (WirePair port in md2.outports)
                        {
                            if (port.external == left.wire)
                            {
                                port.external = del.left_wire;
                            }
                        }
                    }
                 
                    // The surviving wire takes over the source's driver, inport, readers and
                    // outports. left is skipped because it belongs to the node being removed.
                    del.left_wire.src = left.wire.src;
                    del.left_wire.inport = left.wire.inport;
                    foreach (ModWire rt in left.wire.dests)
                    {
                        if (rt == left) continue;
                        del.left_wire.dests.Add(rt);
                    }
                    foreach (WirePair prt in left.wire.outports)
                    {
                        del.left_wire.outports.Add(prt);
                    }
                    // Stop the scan after one merge: the wire graph has changed, and the outer
                    // loop rescans from the start.
                    break;
                }
                if (del != null)
                {
                    module.nodes.Remove(del);
                }
            }
            while (del != null);
            // Phase two uses erase to mark assignments for removal, so all flags are cleared
            // first.
            int rcnt = 0;
           for (int j = 0; j < module.nodes.Count;j++ ) {
               module.nodes[j].erase   = false;
           }

            for(;;) 
            {
                // The check runs before the increment, so at most 11 passes are made (rcnt 0
                // through 10). The loop also ends early on a pass with no rewrites.
                if (rcnt > 10) break;
                ++rcnt;
                changed = false;
                for (i = 0; i < module.nodes.Count; ++i)
                {
                    Node node1 = module.nodes[i];
                    if (node1.erase) continue;  
                    if (node1.left_wire == null) continue;
                    if (node1.ope != 1)
                    {
                        continue;
                    }
                    // lft is the wire this assignment drives, and left is its source.
                    Wire lft = node1.left_wire;
                    ModWire left = node1.right_wires[0];
                    // genuine2 is true when the source is not a plain wire: a constant, or a wire
                    // with an operator, not or neg.
                    bool genuine2 = left.wire == null || left.ope != 0 || left.not || left.neg;
                    // genuine4 is true when the source wire carries slicing or extension fields.
                    bool genuine4 = left.wire != null && (left.st_left != 0 || left.st_right != 0 || left.lg_left != 0 || left.lg_right != 0);
                    // An assignment whose destination feeds no outport becomes a removal
                    // candidate. Any reader that cannot be rewritten below resets the flag.
                    if (lft.outports.Count == 0) {
                        node1.erase = true; 
                    }
                    // Each right wire of another node that reads lft is rewritten to use the
                    // source directly, when the modifiers of both sides can be combined.
                    for (w = 0; w < module.nodes.Count; ++w)
                    {
                        Node node2 = module.nodes[w];
                        if (node2.left_wire == null) continue;
                        if (node1 == node2) continue;
                        foreach (ModWire rt in node2.right_wires)
                        {
                            if (rt.wire == null || rt.wire != lft) continue;
                            // genuine1 and genuine3 are the reader's counterparts of genuine2 and
                            // genuine4.
                            bool genuine1 = rt.ope != 0 || rt.not || rt.neg;
                            bool genuine3 = rt.st_left != 0 || rt.st_right != 0 || rt.lg_left != 0 || rt.lg_right != 0;
                            if (left.wire == null)
                            {
                                // left is const, and rt is non copiable
                                if (genuine3 || genuine1)
                                {
                                    // right wire is connected to other wires and cannot be merged
                                    node1.erase = false;
                                }
                                else
                                {
                                    // rt.node is saved and restored around copy so the reader
                                    // stays tied to node2 whatever copy sets.
                                    Node wk2 = rt.node; 
                                    rt.copy(left);
                                    rt.node = wk2;
                                    changed = true;
                                }
                                continue;
                            }
                            // Wires of different widths are never merged. The remaining cases are
                            // tried in order: plain source, plain reader, modifiers on both.
                            if (rt.wire_width != left.wire_width) {
                                // cannot be merged due to different wire width
                                node1.erase = false;
                                continue;
                            } else if (!genuine2 && !genuine4) {
                                // both left and rt is genuine wires
                                rt.wire = left.wire;
                                // With a plain source, the reader keeps all its own modifiers and
                                // only switches to the source wire.
                                changed = true;
                                continue;
                            } else if (!genuine1 && !genuine3) {
                                // both left and rt are copiable (neither baried)
                                Node wk2 = rt.node;
                                // A reader with no modifiers of its own becomes an exact copy of
                                // the source.
                                rt.copy(left);
                                rt.node = wk2;
                                changed = true;
                                continue;
                            } else if (!genuine2) { // left is genuine
                                // The source has only slicing or extension here. The reader's ope,
                                // not, neg and node are saved before its fields are replaced.
                                bool nt = rt.not;
                                bool ng = rt.neg;
                                int ope = rt.ope;
                                Node bk = rt.node;
                                // A duplicate of the source is built so that left itself stays
                                // unchanged for the node's other readers.
                                ModWire tm = module.dup(left);
                                // The reader's st and lg amounts are folded into the duplicate:
                                // each side is shrunk by st and then extended by lg. For example,
                                // st_left 2 and lg_left 0 give ex_left(-2) and then ex_left(0).
                                tm.ex_left(-rt.st_left);
                                tm.ex_left(rt.lg_left);
                                tm.ex_right(-rt.st_right);
                                tm.ex_right(rt.lg_right);
                                rt.copy(tm);
                                rt.node = bk;
                                // The saved operator, not and neg are reapplied on top of the
                                // combined wire, in that order.
                                if (ope != 0)
                                {
                                    rt.set_redope(ope);
                                }
                                if (nt) rt.invert_not();
                                if (ng)
                                {
                                    // lc_chk is called with a tag naming this place before neg is
                                    // inverted.
                                    rt.lc_chk(list, "reduce_let 1");
                                    rt.invert_neg();
                                }
                                changed = true;
                                continue;
                            }
                            // The source has an operator, not or neg. The reader can absorb it
                            // only if the reader has no slicing and no operator; its not and neg
                            // are then reapplied.
                            if (!genuine3 && rt.ope == 0)
                            { // left copiable
                                bool ng = rt.neg;
                                bool nt = rt.not;
                                Node wk2 = rt.node;
                                rt.copy(left);
                                rt.node = wk2;
                                if (nt) rt.invert_not();
                                if (ng)
                                {
                                    rt.lc_chk(list, "reduce_let 2");
                                    rt.invert_neg();
                                }
                                changed = true;
                            }
                            else {
                                // Any other combination leaves this reader on lft, so the
                                // assignment has to stay.
                                node1.erase = false;
                            }
                        }
                    }
                }
                // A pass with no rewrites means a fixed point, so the loop ends.
                if (!changed) break;
            }
            // Only nodes still marked erase are dropped; a new list is built instead of removing
            // entries in place.
            List<Node> nds = new List<Node>();
            foreach (Node nd in module.nodes)
            {
                if (!nd.erase)
                {
                    nds.Add(nd);
                }
            }
            module.nodes = nds;
            // erased
            foreach (Module sub in module.modules)
            {
                // Sub-modules are reduced after the parent, so port bindings moved in phase one
                // already point at the surviving wires.
                reduce_let(sub, list);
            }
        }

        /// <summary>
        /// Lays out the split container below the 86-pixel top area and the message strip, whose
        /// height is msg_height. For example, msg_height 24 puts the container at y 110, and it is
        /// 110 pixels shorter than the form.
        /// </summary>
        public void set_disp()
        {
            Point pt = new Point(0, msg_height + 86);
            splitContainer1.Location = pt;
            splitContainer1.Height = this.Height - msg_height - 86;
            splitContainer1.Width = this.Width - 16;
            // The error list pane gets 130 pixels only while the list box is visible; otherwise it
            // collapses to 0.
            if (listBox1.Visible)
            {
                splitContainer1.SplitterDistance = 130;
            }
            else
            {
                splitContainer1.SplitterDistance = 0;
            }
            splitContainer1.Refresh();

            panel2.Width = this.Width - 16;
            this.progressBar1.Width = this.Width - 16;

        }

        public void start_cm() {
            // Returns early if the timer is already running, so repeated calls don't re-read
            // top_pos or redo the layout.
            if (timer1.Enabled) return;
            timer1.Enabled = true;
            panel2.Visible = true;
            // top_pos is taken from button6's current x position, and msg_height 24 makes room for
            // panel2 before the relayout.
            top_pos = button6.Location.X;
            msg_height = 24;
            set_disp();
        }

        /// <summary>
        /// Undoes start_cm: stops the timer, hides panel2 and gives the message strip's height back
        /// to the split container.
        /// </summary>
        public void erase_cm()
        {
            timer1.Enabled = false;
            panel2.Visible = false;
            msg_height = 0;
            set_disp();
        }


        /// <summary>
        /// Puts the menus and buttons in the no-document state and empties every view text and
        /// change flag. top_name becomes "".
        /// </summary>
        public void init()
        {
            fileFToolStripMenuItem.Enabled = true;
            newNToolStripMenuItem.Enabled = true;
            openOToolStripMenuItem.Enabled = true;
            saveSToolStripMenuItem.Enabled = true;
            saveAsAToolStripMenuItem.Enabled = true;
            exitXToolStripMenuItem.Enabled = true;
            runRToolStripMenuItem.Enabled = false;
            compileCToolStripMenuItem.Enabled = false;
            timingTToolStripMenuItem.Enabled = false;
            checkKToolStripMenuItem.Enabled = false;
            helpHToolStripMenuItem.Enabled = true;
            mhToolStripMenuItem.Enabled = false;
            procPToolStripMenuItem.Enabled = false;
            verilogVToolStripMenuItem.Enabled = false;
            logLToolStripMenuItem.Enabled = false;

            csvCToolStripMenuItem.Enabled = false;
            csvCToolStripMenuItem1.Enabled = false;
            helpHToolStripMenuItem1.Enabled = true;
            lisenceLToolStripMenuItem.Enabled = true;
            helpHToolStripMenuItem2.Enabled = true;
            versionVToolStripMenuItem.Enabled = true;

            button1.Enabled = true;
            button5.Enabled = false;
            button4.Enabled = false;
            button2.Enabled = false;
            textBox1.Text = "";
            mhdl_text = "";

            func_text = "";
            node_text = "";
            vlog_text = "";
            log_text = "";
            disp_text = "";
            top_name = "";
            mhdl_changed = false;
            func_changed = false;
            node_changed = false;
            vlog_changed = false;
            log_changed = false;
            csv_changed = false;
        }

        /// <summary>
        /// Clears all compile outputs before a new compile. It also resets the module id counter
        /// and empties the shared dummy_module and compile_commons.
        /// </summary>
        public void compile_init()
        { 
            func_text = "";
            node_text = "";
            vlog_text = "";
            log_text = "";
            func_changed= false;
            node_changed= false;
            vlog_changed= false;
            log_changed= false; 
            csv_changed= false; 
            Uty.reset_module_id();
            dummy_module.inports.Clear();
            dummy_module.outports.Clear();
            dummy_module.nodes.Clear();
            dummy_module.modules.Clear();
            compile_commons.clear();
        }

        /// <summary>
        /// Disables the csv view and resets its progress bar and change flag.
        /// </summary>
        public void reset_csv()
        {
            progressBar1.Value = 0;
            csv_changed = false;
            radioButton2.Enabled = false;
            csvCToolStripMenuItem1.Enabled = false;
        }

        /// <summary>
        /// Disables every view selector, clears the change flags and the list, then resets csv and
        /// disables the compile-result buttons.
        /// </summary>
        public void reset_view()
        {
            mhdl_changed = false;
            radioButton1.Enabled = false;
            mhToolStripMenuItem.Enabled = false;
            func_changed= false; 
            radioButton7.Enabled = false;
            procPToolStripMenuItem.Enabled = false;
            node_changed= false; 
            radioButton3.Enabled = false;
            verilogVToolStripMenuItem.Enabled = false;
            vlog_changed= false; 
            radioButton4.Enabled = false;
            logLToolStripMenuItem.Enabled = false;
            log_changed= false; 
            radioButton5.Enabled = false;
            csvCToolStripMenuItem.Enabled = false;

            if (list != null)
            {
                list.Clear();
            }
            reset_csv();
            button5.Enabled = false;
            button4.Enabled = false;
            button2.Enabled = false;
        }

        /// <summary>
        /// Asks whether to save when a source name is set, then clears all texts and views.
        /// </summary>
        public void init_data()
        {
            if (top_name != null && top_name != "")
            {
                if (MessageBox.Show("save current source?", top_name, MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    save_file(top_name);
                }
            }
            top_name = "";
            textBox1.Text = "";
            mhdl_text = "";

            func_text = "";
            node_text = "";
            vlog_text = "";
            log_text = "";
            progressBar1.Value = 0;
            reset_view();
            // mhdl_changed is set after reset_view, which clears it, so the new empty source
            // counts as changed.
            mhdl_changed = true;

        }

        public void ready_mhdl() {
            // reset_view runs first because it disables button5, which is then turned back on
            // along with the mhdl view.
            reset_view();
            button5.Enabled = true;
            runRToolStripMenuItem.Enabled = true;
            compileCToolStripMenuItem.Enabled = true;
            radioButton1.Enabled = true;
            mhToolStripMenuItem.Enabled = true;
            radioButton1.Checked = true;
            disp_text = "mhdl";
        }

        /// <summary>
        /// Enables the buttons and menus that need node output.
        /// </summary>
        public void ready_node()
        {
            button4.Enabled = true;
            button2.Enabled = true;
            timingTToolStripMenuItem.Enabled = true;
            checkKToolStripMenuItem.Enabled = true;
        }

        /// <summary>
        /// A false argument changes nothing; button1 is only ever turned on here.
        /// </summary>
        public void set_license(bool agreed)
        {
            if (agreed)
            {
                button1.Enabled = true;
            }

        }


        /// <summary>
        /// The path up to the first '.' of its file name; the folders are kept whole.
        /// </summary>
        static string cut_ext(string path)
        {
            // The search starts where the file name begins, so dots in folder names are ignored.
            // For example, "C:\a.b\top.v1.mhdl" gives "C:\a.b\top".
            int dot = path.IndexOf('.', path.Length - System.IO.Path.GetFileName(path).Length);
            return dot >= 0 ? path.Substring(0, dot) : path;
        }

        /// <summary>
        /// Saves only the view currently shown, under key with that view's extension, or via a save
        /// dialog when key is "".
        /// </summary>
        public void save_file(string key)
        {
            System.IO.StreamWriter sw = null;
            // The emptiness check looks at the stored mhdl_text, not at the textbox.
            if (mhdl_text == "")
            {
                MessageBox.Show("No data to save", "OK?");
            }
            else if (key != "")
            {
                // key loses its extension and becomes the new top_name, whether or not
                // open_outfile then succeeds.
                key = cut_ext(key);
                top_name = key;
                // An unknown disp_text, such as "csv", writes nothing.
                if (disp_text == "mhdl")
                {
                    mhdl_text = textBox1.Text;
                    sw = open_outfile(key + ".mhdl", "mhdl file|*.mhdl|all files|*.*", "mhdl file");
                    if (sw != null)
                    {
                        sw.Write(mhdl_text);
                        sw.Close();
                    }
                }
                else if (disp_text == "func")
                {
                    func_text = textBox1.Text;
                    sw = open_outfile(key + ".func", "func file|*.func|all files|*.*", "func file");
                    if (sw != null)
                    {
                        sw.Write(func_text);
                        sw.Close();
                    }
                }
                else if (disp_text == "node")
                {
                    node_text = textBox1.Text;
                    sw = open_outfile(key + ".node", "node file|*.node|all files|*.*", "node file");
                    if (sw != null)
                    {
                        sw.Write(node_text);
                        sw.Close();
                    }
                }
                else if (disp_text == "vlog")
                {
                    vlog_text = textBox1.Text;
                    sw = open_outfile(key + ".v", "verilog file|*.v|all files|*.*", "verilog file");
                    if (sw != null)
                    {
                        sw.Write(vlog_text);
                        sw.Close();
                    }
                }
                else if (disp_text == "log")
                {
                    log_text = textBox1.Text;
                    sw = open_outfile(key + ".log", "log file|*.log|all files|*.*", "log file");
                    if (sw != null)
                    {
                        sw.Write(log_text);
                        sw.Close();
                    }
                }
            }
            else
            {
                // With no key, the user picks the file name. Cancelling shows a message and leaves
                // top_name unchanged.
                if (disp_text == "mhdl")
                {
                    mhdl_text = textBox1.Text;
                    SaveFileDialog sd = new SaveFileDialog();
                    sd.Filter = "mhdl file|*.mhdl|all files|*.*";
                    if (sd.ShowDialog() != DialogResult.OK)
                    {
                        MessageBox.Show("file cannot open", "OK?");
                        return;
                    }
                    // top_name is derived from the chosen path before the file is written.
                    top_name = cut_ext(sd.FileName);
                    sw = new System.IO.StreamWriter(sd.FileName);
                    sw.Write(mhdl_text);
                    sw.Close();
                }
                else if (disp_text == "func")
                {
                    func_text = textBox1.Text;
                    SaveFileDialog sd = new SaveFileDialog();
                    sd.Filter = "func file|*.func|all files|*.*";
                    if (sd.ShowDialog() != DialogResult.OK)
                    {
                        MessageBox.Show("file cannot open", "OK?");
                        return;
                    }
                    top_name = cut_ext(sd.FileName);
                    sw = new System.IO.StreamWriter(sd.FileName);
                    sw.Write(func_text);
                    sw.Close();
                }
                else if (disp_text == "node")
                {
                    node_text = textBox1.Text;
                    SaveFileDialog sd = new SaveFileDialog();
                    sd.Filter = "node file|*.node|all files|*.*";
                    if (sd.ShowDialog() != DialogResult.OK)
                    {
                        MessageBox.Show("file cannot open", "OK?");
                        return;
                    }
                    top_name = cut_ext(sd.FileName);
                    sw = new System.IO.StreamWriter(sd.FileName);
                    sw.Write(node_text);
                    sw.Close();
                }
                else if (disp_text == "vlog")
                {
                    vlog_text = textBox1.Text;
                    SaveFileDialog sd = new SaveFileDialog();
                    sd.Filter = "verilog file|*.v|all files|*.*";
                    if (sd.ShowDialog() != DialogResult.OK)
                    {
                        MessageBox.Show("file cannot open", "OK?");
                        return;
                    }
                    top_name = cut_ext(sd.FileName);
                    sw = new System.IO.StreamWriter(sd.FileName);
                    sw.Write(vlog_text);
                    sw.Close();
                }
                else if (disp_text == "log")
                {
                    log_text = textBox1.Text;
                    SaveFileDialog sd = new SaveFileDialog();
                    sd.Filter = "log file|*.log|all files|*.*";
                    if (sd.ShowDialog() != DialogResult.OK)
                    {
                        MessageBox.Show("file cannot open", "OK?");
                        return;
                    }
                    top_name = cut_ext(sd.FileName);
                    sw = new System.IO.StreamWriter(sd.FileName);
                    sw.Write(log_text);
                    sw.Close();
                }
            }
        }
        /// <summary>
        /// Writes all five texts as separate files named from top_name. A failed file is reported
        /// and the rest are still written.
        /// </summary>
        public void save_all(string key)
        {
            System.IO.StreamWriter sw = null;
            if (key == "")
            {
                MessageBox.Show("No data to save", "OK?");
                return;
            }
            else
            {
                // Here the extension is cut at the first '.' anywhere in key, unlike cut_ext.
                if (key.IndexOf('.') >= 0) key = key.Substring(0, key.IndexOf('.'));
                if (disp_text == "mhdl")
                {
                    mhdl_text = textBox1.Text;
                }
            }
            // Only mhdl_text is refreshed from the textbox; the other files get their stored
            // texts.
            sw = open_outfile(top_name + ".mhdl", "mhdl file|*.mhdl|all files|*.*", "mhdl file");
            if (sw != null)
            {
                sw.Write(mhdl_text);
                sw.Close();
            }
            else
            {
                MessageBox.Show("file cannot open", "OK?");
            }
            sw = open_outfile(top_name + ".func", "func file|*.func|all files|*.*", "func file");
            if (sw != null)
            {
                sw.Write(func_text);
                sw.Close();
            }
            else
            {
                MessageBox.Show("file cannot open", "OK?");
            }
            sw = open_outfile(top_name + ".node", "node file|*.node|all files|*.*", "node file");
            if (sw != null)
            {
                sw.Write(node_text);
                sw.Close();
            }
            else
            {
                MessageBox.Show("file cannot open", "OK?");
            }
            sw = open_outfile(top_name + ".v", "verilog file|*.v|all files|*.*", "verilog file");
            if (sw != null)
            {
                sw.Write(vlog_text);
                sw.Close();
            }
            else
            {
                MessageBox.Show("file cannot open", "OK?");
            }
            sw = open_outfile(top_name + ".log", "log file|*.log|all files|*.*", "log file");
            if (sw != null)
            {
                sw.Write(log_text);
                sw.Close();
            }
            else
            {
                MessageBox.Show("file cannot open", "OK?");
            }
        }

        /// <summary>
        /// Saves the current source without asking when one is named, then resets the window and
        /// opens an empty mhdl view.
        /// </summary>
        public void new_data()
        {
            if (top_name != "")
            {
                save_file(top_name);
            }
            init();
            ready_mhdl();
        }

        /// <summary>
        /// Switches textBox1 or the grid to the view named by sel_text and checks its radio button.
        /// </summary>
        public void disp(string sel_text)
        {
            // Only mhdl edits are kept on switching; text typed in other views is replaced without
            // being stored.
            if (disp_text == "mhdl")
            {
                mhdl_text = textBox1.Text;
            }
            disp_text = sel_text;
            if (sel_text == "mhdl")
            {
                dataGridView1.Visible = false;
                textBox1.Visible = true;
                textBox1.Text = mhdl_text;
                radioButton1.Checked = true;
            }
            if (sel_text == "func")
            {
                dataGridView1.Visible = false;
                textBox1.Visible = true;
                textBox1.Text = func_text;
                radioButton7.Checked = true;
            }
            if (sel_text == "node")
            {
                dataGridView1.Visible = false;
                textBox1.Visible = true;
                textBox1.Text = node_text;
                radioButton3.Checked = true;
            }
            if (sel_text == "vlog")
            {
                dataGridView1.Visible = false;
                textBox1.Visible = true;
                textBox1.Text = vlog_text;
                radioButton4.Checked = true;
            }
            if (sel_text == "log")
            {
                dataGridView1.Visible = false;
                textBox1.Visible = true;
                textBox1.Text = log_text;
                radioButton5.Checked = true;
            }
            if (sel_text == "csv")
            {
                dataGridView1.Visible = true;
                textBox1.Visible = false;
                radioButton2.Checked = true;
            }
            // Text views get focus with the caret at the start.
            if (sel_text != "csv")
            {
                textBox1.Focus();
                textBox1.SelectionStart = 0;
                textBox1.SelectionLength = 0;
            }
        }

        /// <summary>
        /// Merges both error lists through IntStrBT and lists them in the order sort returns.
        /// errors1 is replaced by the merged list; errors2 is left as is.
        /// </summary>
        public void disp_error(Errors errors1, Errors errors2)
        {
            IntStr wk2;
            IntStrBT tree = new IntStrBT();
            foreach (IntStr wi in errors1.err_msgs)
            {
                tree.insert(wi);
            }
            foreach (IntStr wi in errors2.err_msgs)
            {
                tree.insert(wi);
            }
            // The list box is shown only when there is at least one error, and the splitter
            // follows as in set_disp.
            List<IntStr> errs = tree.sort();
            listBox1.Items.Clear();
            if (errs.Count != 0)
            {
                listBox1.Visible = true;
            }
            else
            {
                listBox1.Visible = false;
            }
            if (listBox1.Visible)
            {
                splitContainer1.SplitterDistance = 130;
            }
            else
            {
                splitContainer1.SplitterDistance = 0;
            }
            errors1.err_msgs.Clear();
            if (listBox1.Visible)
            {
                foreach (IntStr vi in errs)
                {
                    wk2 = vi;
                    errors1.err_msgs.Add(wk2);
                    listBox1.Items.Add(string.Format("line({0}): {1}", wk2.level, wk2.str));
                }
            }
        }

        /// <summary>
        /// Lists the sorted errors with duplicates removed and writes that list back into errors.
        /// For example, (3,"a"), (3,"b"), (3,"a"), (5,"a") shows "line(3): a", "    line(3): b",
        /// "line(5): a".
        /// </summary>
        public void disp_error(Errors errors)
        {
            int before;
            IntStrBT tree = new IntStrBT();
            foreach (IntStr wi in errors.err_msgs)
            {
                tree.insert(wi);
            }
            List<IntStr> errs = tree.sort();
            listBox1.Items.Clear();
            if (errs.Count != 0)
            {
                listBox1.Visible = true;
            }
            else
            {
                listBox1.Visible = false;
            }
            if (listBox1.Visible)
            {
                splitContainer1.SplitterDistance = 130;
            }
            else
            {
                splitContainer1.SplitterDistance = 0;
            }
            errors.err_msgs.Clear();
            if (listBox1.Visible)
            {
                before = -1;
                List<string> usd = new List<string>();
                foreach (IntStr vi in errs)
                {
                    // The first entry of a run with the same line number is shown flush; later,
                    // different messages in that run are indented, and repeated ones are dropped.
                    if (vi.level == before)
                    {
                        if (!usd.Contains(vi.str))
                        {
                            errors.err_msgs.Add(vi);
                            listBox1.Items.Add(string.Format("    line({0}): {1}", vi.level, vi.str));
                            usd.Add(vi.str);
                        }
                    }
                    else
                    {
                        // usd holds only the messages of the current line number, so it is emptied
                        // whenever the number changes.
                        usd.Clear();
                        errors.err_msgs.Add(vi);
                        usd.Add(vi.str);
                        listBox1.Items.Add(string.Format("line({0}): {1}", vi.level, vi.str));
                        before = vi.level;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the chosen .mhdl file's text, or null if the dialog is cancelled. On cancel,
        /// init is skipped and the current state is kept.
        /// </summary>
        public string open_file()
        {
            string full_name = null;
            string inp;
            string str = null;
            OpenFileDialog od = new OpenFileDialog();
            od.Filter = "MHDL|*.mhdl";
            if (top_name != null && top_name != "")
            {
                if (MessageBox.Show("save current source?", top_name, MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    save_file(top_name);
                }
            }
            if (od.ShowDialog() != DialogResult.OK)
            {
                MessageBox.Show("file cannot open", "open", MessageBoxButtons.OK);
                return null;
            }
            // init runs only after a file was chosen, so cancelling never clears the open source.
            init();
            full_name = od.FileName;
            compile_commons.fname = full_name;
            top_name = cut_ext(full_name);
            System.IO.StreamReader wk = new System.IO.StreamReader(od.FileName);
            while (true)
            {
                inp = wk.ReadLine();
                if (inp == null) break;
                // str starts as null, and concatenation treats null as empty. Each line, the last
                // included, gets a trailing "\r\n", and an empty file returns null.
                str += inp + "\r\n";
            }
            wk.Close();
            ready_mhdl();
            return str;
        }

        /// <summary>
        /// Builds a suffix quoting source line idx for a message; a negative idx means there is no
        /// source line and gives "".
        /// </summary>
        public string source_str(int idx)
        {
            string rt;
            if (idx < 0)
            {
                rt = "";
            }
            else
            {
                rt =  string.Format("\r\nsource: {0}", Uty.src_lines[idx]);
            }
            return rt;
        }

    }
}
