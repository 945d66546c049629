/*
 * Compiles a parsed program into a hardware module and then balances its timing, driving the
 * form's buttons and text views along the way. The term rewriters work on the parsed term tree in
 * place, recursing into children first. compile2 builds the top function, generates the module
 * into dummy_module, and then unlocks the views and menus. The timing methods walk the nodes in
 * passes: a node can settle only once all of its inputs are done. A pass that needs registers
 * stops early, insert_reg adds them, and the passes repeat until one makes no progress.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
namespace BELVIFEN {
	public partial class Form1 : Form{
		#region 部品メソッド
		/// <summary>
		/// Gathers the constant operands of a level 5, 6, 7, 9 or 10 term into one nested group
		/// with the same level. This happens only when there are at least two constants and at
		/// least one non-constant. Children are rewritten first, in place, so the results of the
		/// recursive calls are not needed. For example, operands [x, 2, y, 3] become [x, y, (2,
		/// 3)], while [2, x, 3] becomes [(2, 3), x].
		/// </summary>
		public Term optimize2( Term term ){
			if( term.terms == null ){
				return term;
			}
			foreach( Term item in term.terms.terms ){ optimize2(item); }
			// Level 8 and any level not listed are left unchanged after their children are
			// processed.
			switch( term.terms.level ){
				case 5 :
				case 6 :
				case 7 :
				case 9 :
				case 10 : {break;}
				case 8 :
				default :{return term;}
			}
			List<Term> terms = new List<Term>();
			List<Term> var_terms = new List<Term>();
			bool is_head = true;
			bool is_head_const = false;
			Ope ope = null;
			bool is_cont = true;
			int last_const_ln = -1;
			int last_var_ln = -1;
			foreach( Term tr in term.terms.terms ){
				if( tr.var != null && ( tr.var.is_const || tr.var.est_const ) ){
					// is_head is true only for the first operand, so is_head_const records whether
					// the list starts with a constant.
					if( is_head ){ is_head_const = true; }
					// The group's operator comes from the first constant only. If that constant
					// has none, a default Ope is built from the term's level.
					if( is_cont ){ ope = tr.ope == null ? ( new Ope( term.terms.level , false , 0 ) ) : tr.ope ; }
					is_cont = false;
					terms.Add( tr );
					last_const_ln = tr.ln;
				} else{
					if( is_head ){ is_head_const = false; }
					var_terms.Add( tr );
					last_var_ln = tr.ln;
				}
				is_head = false;
			}
			if( terms.Count > 1 && var_terms.Count != 0 ){
				// When the group operator is inverted, every grouped constant's operator is
				// inverted too.
				if( ope != null && ope.inv ){ foreach( Term item in terms ){ item.ope = item.ope.invert(); } }
				Terms n_terms = new Terms( null , last_const_ln );
				n_terms.level = term.terms.level;
				foreach( Term item in terms ){ n_terms.terms.Add( item ); }
				Term n_term = new Term( n_terms , ope , last_const_ln );
				term.terms.terms.Clear();
				// The group goes in front when the original list began with a constant, and
				// otherwise after all the non-constant operands.
				if( is_head_const ){
					term.terms.terms.Add( n_term );
					foreach( Term item in var_terms ){ term.terms.terms.Add( item ); }
				} else{
					foreach( Term item in var_terms ){ term.terms.terms.Add( item ); }
					term.terms.terms.Add( n_term );
				}
			}
			return term;
		}
		/// <summary>
		/// Replaces each child with its recursively rewritten result. For level 9 terms it also
		/// folds a negated child into its sign. An ope_term whose operator is "-" is unwrapped, and
		/// the sign is flipped: "a - (-b)" becomes "a + b", and "a + (-b)" or a child with no
		/// operator becomes "a - b".
		/// </summary>
		public Term optimize3( Term term ){
			if( term.terms == null ){ return term; }
			List<Term> l = new List<Term>();
			Term item;
			foreach( Term item0 in term.terms.terms ){ item = optimize3(item0); l.Add( item ); }
			// The children are collected into a separate list and copied back, because a List
			// cannot be modified while foreach is enumerating it.
			term.terms.terms.Clear();
			foreach( Term item0 in l ){ term.terms.terms.Add( item0 ); }
			if( term.terms.level != 9 ){ return term; }
			l.Clear();
			foreach( Term item0 in term.terms.terms ){
				item = item0;
				if( item.ope_term != null && item.ope_term.ope.str == "-" ){
					item = item.ope_term.term;
					// The unwrapped inner term takes on the flipped sign, and its own operator is
					// overwritten.
					if( item0.ope != null && item0.ope.str == "-" ){ item.ope = new Ope("+"); } else { item.ope = new Ope("-"); }
				}
				l.Add( item );
			}
			term.terms.terms.Clear();
			foreach( Term item0 in l ){ term.terms.terms.Add(item0); }
			return term;
		}
		public Term optimize4( Term term ){
			return term;
		}
		/// <summary>
		/// Allocates each of the procedure's root terms with a null first argument, then does the
		/// same for every child procedure, depth first.
		/// </summary>
		public void term2func( Proc root ){
			foreach( Term term in root.root_terms.terms ){ root.alloc_term( null , term ); }
			foreach( Proc proc in root.children ){ term2func(proc); }
		}
		public void compile2(){
			List<string> compiled = null;
			List<Func> missions = null;
			compiled = new List<string>();
			// The top function is built, linked to dummy_module and checked only when this
			// recursive check returns false.
			if(!compile_commons.proc_entry.rec_check( compiled , list , compile_errors )){
				top_func = make_fd( compile_commons.proc_entry , compile_errors , null , null );
				set_external_inlinks( top_func , compile_commons , dummy_module );
				missions = new List<Func>();
				top_func.rec_check( missions, list , compile_errors );
			}
			// With compile errors, the report goes to the log view and code generation is skipped.
			if( compile_errors.errors != 0 ){
				log_text += list.report();
				radioButton5.Enabled = true;
				disp("log");
				disp_error( compile_errors );
			} else {
				if( compile_errors.warning != 0 ){
					log_text += list.report();
					radioButton5.Enabled = true;
				}
				func_text += Module1.list_func( top_func , 0 );
				disp("func");
				// Generates hardware from top_func into dummy_module. The first submodule is then
				// treated as the generated design.
				Coders.fd_coder(dummy_module,top_func,list,eiviron,coder_errors);
				if( dummy_module.modules.Count != 0 ){
					clear_active(dummy_module.modules[0],list);
					// Activity is cleared and then spread backward from every output port, so only
					// logic that reaches an output stays active.
					foreach( WirePair item in dummy_module.modules[0].outports ){ item.external.active = true; back_activate( item.local , list ); }
				}
				radioButton3.Enabled = true;
				if( eiviron.reduce_let && dummy_module.modules.Count != 0 ){ reduce_let( dummy_module.modules[0] , list ); }
				if( compile_errors.errors != 0 || coder_errors.errors != 0 ){
					radioButton3.Enabled = true;
					disp_error( compile_errors , coder_errors );
				} else {
					if( compile_errors.warning != 0 || coder_errors.warning != 0 ){
						disp_error( compile_errors , coder_errors );
						radioButton5.Enabled = true;
					}
					radioButton3.Enabled = true;
					radioButton4.Enabled = true;
					radioButton7.Enabled = true;
					radioButton2.Enabled = false;
					procPToolStripMenuItem.Enabled = true;
					verilogVToolStripMenuItem.Enabled = true;
					logLToolStripMenuItem.Enabled = true;
					csvCToolStripMenuItem1.Enabled = false;
					// When generation produced no module, the node view shows a notice instead of
					// Verilog.
					node_text = dummy_module.modules.Count != 0 ? node_report( dummy_module.modules[0] , 0 ) : "";
					if( dummy_module.modules.Count != 0 ){
						vlog_text = make_vlog( dummy_module.modules[0] );
						ready_node();
						disp("vlog");
					} else{
						node_text = "no module made\r\n\r\n" + node_text;
						disp("node");
					}
					log_text += list.report();
					if( log_text.Length > 1 ){
						radioButton5.Enabled = true;
						disp("log");
					}
					if( dummy_module.modules.Count != 0 ){ log_text += dummy_module.modules[0].use_defined(); }
					start_cm();
				}
			}
		}

        /// <summary>
        /// Settles one node when all of its inputs are ready, or queues registers for its inputs.
        /// It returns false when the node is already done, has no output wire, or is still waiting
        /// for an input wire that is not done and has a non-zero width. It returns true when the
        /// node was settled or registers were queued.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool timing(Node node, Module module, List<InsRegItem> ins_regs, IndentedList list)
        {
            if (node.done)
            {
                return false;
            }
            else if (node.left_wire == null)
            {
                return false;
            }
            else
            {
                // get logic delay from the operator
                if (node.ope != 0)
                {
                    // Operator codes map to delays from the environment settings. Codes 1 and 9,
                    // and any code not listed, add no delay of their own.
                    switch (node.ope)
                    {
                        case 1: node.logic_delay = 0; break;
                        case 2: node.logic_delay = eiviron.add_sub_delay; break;
                        case 3: node.logic_delay = eiviron.add_sub_delay; break;
                        case 4: node.logic_delay = eiviron.mul_delay; break;
                        case 5: node.logic_delay = eiviron.and_or_delay; break;
                        case 6: node.logic_delay = eiviron.and_or_delay; break;
                        case 7: node.logic_delay = eiviron.and_or_delay; break;
                        case 8: node.logic_delay = eiviron.if_delay; break;
                        case 9: node.logic_delay = 0; break;
                    }
                }

                // check all right wires are checked
                foreach (ModWire item in node.right_wires)
                {
                    // A null input entry is logged as an error, and the node does not progress in
                    // this pass.
                    if (item == null)
                    {
                        list.Add(String.Format("*** error(timing): mod_wire or mod_wire->wire is null at node({0})", node));
                        return false;
                    }
                    else if ((item.wire) != null && item.wire.done == false && item.wire.width != 0)
                    {
                        return false;
                    }
                }

                // there are ready wires, go so deep
                int max_clock_delay = 0;// clock_delay max
                double max_logic_delay = 0;// logic_delay max
                bool is_first = true;
                for (int t = 0; t < node.right_wires.Count; t++)
                {
                    ModWire wire = node.right_wires[t];
                    if (wire.wire == null) { continue; }
                    if (wire.wire.width == 0) { continue; }
                    // is_first makes the first usable input set both maxima, whatever its values.
                    // Wires with zero width or no wire are ignored.
                    if (is_first || wire.wire.clock_delay > max_clock_delay){ max_clock_delay = wire.wire.clock_delay; }
                    if (is_first || wire.wire.logic_delay > max_logic_delay) { max_logic_delay = wire.wire.logic_delay; }
                    is_first = false;
                }
                foreach( ModWire wire in node.right_wires){
                    if( wire.wire == null || wire.wire.width == 0 ){ continue; }
                    // Inputs arriving on an earlier clock than the latest one are aligned first,
                    // one wire per call. With inputs at clock delays 1 and 2, the wire at 1 is
                    // queued for a register and the method returns at once.
                    if (wire.wire.clock_delay < max_clock_delay)
                    {
                        ins_regs.Add(new InsRegItem(wire,node,module));
                        wire.wire.used = true;
                        return true;
                    }
                }

                // if clock timing ok and logic timing over, insert registers
                if (max_logic_delay + node.logic_delay > limit_logic_delay)
                {
                    List<Wire> wires = new List<Wire>();
                    foreach (ModWire wire in node.right_wires)
                    {
                        if (wire.wire == null || wire.wire.width == 0) { continue; }
                        if (wires.Contains(wire.wire)) { continue; }
                        wires.Add(wire.wire);
                        wire.wire.used = true;
                        ins_regs.Add(new InsRegItem(wire, node, module));
                    }
                    return true;
                }

                // process of this node is over
                node.done = true;
                wire_done(node.left_wire, list);
                // calc the logic timing
                double properg_logic_delay = node.logic_delay;
                // A negated input raises the node's own delay to at least the add/sub delay, and
                // an inverted input raises it to at least the and/or delay. The larger value is
                // kept.
                foreach (ModWire wire in node.right_wires)
                {
                    if (wire != null && wire.neg) { properg_logic_delay = properg_logic_delay > eiviron.add_sub_delay ? properg_logic_delay : eiviron.add_sub_delay; }
                    if (wire != null && wire.not) { properg_logic_delay = properg_logic_delay > eiviron.and_or_delay ? properg_logic_delay : eiviron.and_or_delay; }
                }
                // A registered output restarts the logic delay at 0 and moves one clock later.
                // Otherwise the output carries the sum of delays on the same clock as its latest
                // input.
                node.left_wire.logic_delay = node.left_wire.registered ? 0 : (max_logic_delay + properg_logic_delay);
                node.left_wire.clock_delay = node.left_wire.registered ? ( max_clock_delay + 1 ) : max_clock_delay;
				node.left_wire.trans_delay();
				foreach( ModWire wire in node.right_wires){ if( wire.wire != null ){ wire.wire.used = true; } }
                return true;
            }
        }

        /// <summary>
        /// Runs one timing pass over a module's own nodes and then its submodules. It stops as soon
        /// as any registers are queued, so each pass inserts registers for at most one node. The
        /// result is true if any node progressed.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool timing(Module module, List<InsRegItem> ins_regs, IndentedList list)
        {
            bool ret = false;
            Node item = null;
            Module item_m = null;

            foreach (Node item0 in module.nodes)
            {
                item = item0;
                if( item.left_wire == null ){ continue; }
                if( timing( item , module , ins_regs , list ) ) { ret = true; }
                if (ins_regs.Count != 0) { return true; }
            }
            foreach (Module item0 in module.modules)
            {
                item_m = item0;
                foreach (WirePair item1 in item_m.inports)
                {
                    item1.local.done = item1.external.done;
                    item1.local.used = item1.external.used;
                    item1.local.clock_delay = item1.external.clock_delay;
                    item1.local.logic_delay = item1.external.logic_delay;
                }
                if (timing(item_m, ins_regs, list)) { ret = true; }
                foreach (WirePair item1 in item_m.outports)
                {
                    item1.external.done = item1.local.done;
                    item1.external.used = item1.local.used;
                    item1.external.clock_delay = item1.local.clock_delay;
                    item1.external.logic_delay = item1.local.logic_delay;
                }
                if (ins_regs.Count != 0) { return true; }
            }
            return ret;
        }

        /// <summary>
        /// Runs the full timing closure on the generated module. It exits without changes if the
        /// license test fails.
        /// </summary>
        public void timing()
        {
            IndentedList list = null;
            List<InsRegItem> ins_regs = null;
            Port item_port = null;
            Link link;
            bool again;

            button4.Enabled = false;
            if (license_test(false) == false){ return; }

            ins_regs = new List<InsRegItem>();
            ins_regs.Clear();
            list = new IndentedList();
            radioButton5.Enabled = false;
            timing_init( dummy_module.modules[0] , list);
            // The top function's input wires, together with any optional exp, of and uf wires, are
            // marked done first so that the nodes they feed can settle.
            foreach (Port item0 in top_func.inports )
            {
                item_port = item0;
                link = item_port.link;
                wire_done(link.man, list);
                if (link.exp != null) { wire_done(link.exp, list); }
                if (link.of != null) { wire_done(link.of, list); }
                if (link.uf != null) { wire_done(link.uf, list); }
            }

            limit_logic_delay = eiviron.limit_delay;
            // Each pass either settles nodes or queues registers. Passes repeat until a pass makes
            // no progress, and insert_reg is called whenever the pass left items in ins_regs.
            do
            {
                ins_regs.Clear();
                again = timing(dummy_module.modules[0], ins_regs, list);
                if (ins_regs.Count != 0) { insert_reg(ins_regs, list); }
            } while (again);
            // 接続先の情報を反映
            sync_link( dummy_module.modules[0] , list );

            set_sync(dummy_module.modules[0]);

            // Activity is recomputed from the outputs because register insertion changed the node
            // graph.
            clear_active(dummy_module.modules[0],list);

            foreach (WirePair item0 in dummy_module.modules[0].outports)
            {
                item0.external.active = true;
                back_activate( item0.local , list );
            }
            if (list.list.Count != 0)
            {
                log_text = list.report();
                radioButton5.Enabled = true;
            }
            // The log is overwritten only when the timing list has entries. Otherwise it is
            // appended to.
            log_text += dummy_module.modules[0].use_defined();
            vlog_text = make_vlog(dummy_module.modules[0]);
            if (log_text != "") { disp("log"); }
            disp("vlog");
        }
		#endregion
	}
}
