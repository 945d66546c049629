/*
 * Turns a tree of Module objects into Verilog text, prints node equations, marks wires active by
 * walking back from a wire to its sources, and flags input ports as types. It also runs the
 * compile pipeline: parsing, four optimization passes and building the Func tree. make_vlog writes
 * one module: its port list with range and bias comments, child instances, wire declarations,
 * assignments and a clocked always block, then recurses into the children. make_fd and
 * alloc_std_func share a procedure's defined_links and undefined_links lists, so a link made by
 * one node is found by later nodes. The form's list, eiviron and dummy_module fields collect
 * messages and settings across these methods.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;


namespace BELVIFEN
{
	public partial class Form1 : Form
	{
        //verilog 出力
        public string make_vlog(Module module)
        {
            // A null module yields an empty string, so the recursive calls on child modules at the
            // end add nothing for it.
            if (module == null) { return ""; }

            // src holds the header and the final result and src_local holds this module's body.
            // dff collects the nonblocking assignments of registered wires, which are wrapped in
            // one always block at the end.
            string src = "";
            string src_local = "";
            string warnings = "";
            string dff = "";
            List<string> args = null;
            List<string> params_vlog = null;
            List<string> params_belvifen = null;
            List<string> params_out_belvifen = null;
            // Output wires already declared in the port list. Later nodes driving them use
            // "assign" instead of declaring them again.
            List<Wire> wire_decls = null;
            // External wires driven by child outputs that still need their own wire declaration in
            // this module.
            List<Wire> child_wires = null;
            bool decl_comma;
            bool needs_none = false;

            args = new List<string>();
            params_vlog = new List<string>();
            params_belvifen = new List<string>();
            params_out_belvifen = new List<string>();
            wire_decls = new List<Wire>();

            // Counts outputs of nonzero width. A width of zero marks a constant, which has no
            // Verilog net.
            int entity_count = 0;
            foreach (WirePair pair in module.outports)
            {
                if (pair.local.width != 0) { entity_count += 1; }
            }

            // With no non-constant output, no Verilog module is written. Only the constant ports
            // are listed as comments, and an "e" follows the bias when the value is not certain.
            // Example: a constant input x with bias 3, certain false and no external wire gives
            // "//\tconst in x(external: ) = 3e".
            if (entity_count == 0)
            {
                src += "// module " + module.name + " has no entities\r\n";
                foreach (WirePair pair in module.inports)
                {
                    if(pair.local.width==0)
                    {
                        src += "//\tconst in " + pair.local.name + "(external: " + (pair.external!=null?pair.external.name:"") + ") = " + pair.local.bias + (pair.local.certain?"":"e") + "\r\n";
                    }
                }
                foreach (WirePair pair in module.outports)
                {
                    if (pair.local.width == 0)
                    {
                        src += "//\tconst out " + pair.local.name + "(external: " + (pair.external!=null?pair.external.name:"") + ") = " + pair.local.bias + (pair.local.certain?"":"e") + "\r\n";
                    }
                }
                src += "\r\n";
                return src;
            }

            src += string.Format("module {0}(\r\n", module.name);

            if (module.description != "")
            {
                // The padding count is (60 - length) / 2 on each side. Example: a 20-character
                // description gives bar_str(20) before it and after it.
                src += "// " + Module1.bar_str((60 - module.description.Length) / 2) + " " + module.description + " "
                    + Module1.bar_str((60 - module.description.Length) / 2) + "\r\n";
            }

            foreach (WirePair pair in module.inports)
            {
                // From here on, args and params_belvifen must stay index-aligned. Every branch that
                // adds to args also adds to params_belvifen, including this null case, and the joining
                // loop below reads params_belvifen[i] for each args[i].
                if (pair.local == null) { args.Add("error"); params_belvifen.Add(""); continue; }

                Wire wire = pair.local;
                // Inactive non-constant inputs are dropped from the port list entirely. Constant
                // inputs pass this test whatever their active flag and reach the comment branch
                // below.
                if (!wire.active && wire.width != 0) { continue; }

                // A constant input adds an empty arg, so it shows up only as a comment line inside
                // the port list.
                if (wire.width == 0)
                {
                    args.Add("");
                    params_belvifen.Add("const in " + wire.name + "(external: " + (pair.external != null ? pair.external.name : "") + ") = " + wire.bias
                        + (wire.certain ? "" : "e") + "");
                    continue;
                }

                string sign_str = "";
                sign_str = wire.sd ? "signed " : "";
                string gb_str = "";
                gb_str = wire.guaranteed_bits > wire.width ? string.Format(", gb({0})", wire.guaranteed_bits) : "";
                string err_str = "";
                err_str = wire.certain ? gb_str : ", e";
                string delay_str = "";
                args.Add(string.Format("{0}\tinput {1}{2} {3}", warnings, sign_str, Uty.vect_str(wire.width), wire.name));
                // The delay suffix " @(clock_delay, logic_delay)" is left out when both delays are
                // zero.
                delay_str = wire.clock_delay==0 && wire.logic_delay==0? "": string.Format(" @({0}, {1})", wire.clock_delay, wire.logic_delay);

                // The port comment has the form "(min~max)+bias". Example: minimum 0, maximum 255,
                // bias 0 and certain with no delay give "(0~255)+0".
                params_belvifen.Add(
                    string.Format("({0}~{1})+{2}{3}{4}", wire.minimum, wire.maximum, wire.bias, err_str, delay_str)
                    );
            }
            if (module.sync)
            {
                // The clock port goes after the inputs and before the outputs. Its empty
                // params_belvifen entry keeps the two lists aligned and adds no comment.
                args.Add("\tinput clock");
                params_belvifen.Add("");
            }
            foreach (WirePair pair in module.outports)
            {
                // Unlike inputs, outputs are not filtered by their active flag.
                if (pair.local == null) { args.Add("error"); params_belvifen.Add(""); continue; }

                Wire wire = pair.local;
                // Constant outputs become comment-only lines. They take no slot in params_vlog and
                // are not added to wire_decls.
                if (wire.width == 0)
                {
                    args.Add("");
                    params_belvifen.Add("const out " + wire.name + "(external: " + (pair.external != null ? pair.external.name : "") + ") = " + wire.bias
                        + (wire.certain ? "" : "e") + "");
                    continue;
                }

                string sign_str = "";
                sign_str = wire.sd ? "signed " : "";
                string reg_str = "";
                reg_str = wire.registered ? "reg " : "";
                string err_str2 = "";
                err_str2 = wire.certain ? "" : ", e";
                string delay_str = "";

                // params_vlog and params_out_belvifen are added in step, so index j in one matches
                // index j in the other. Registered outputs are declared "reg" right in the port
                // list.
                params_vlog.Add(string.Format("{0}\toutput {1}{2}{3} {4}", warnings, reg_str, sign_str, Uty.vect_str(wire.width), wire.name));
                delay_str = wire.clock_delay==0 && wire.logic_delay==0? "": string.Format(" @({0}, {1})", wire.clock_delay, wire.logic_delay);

                params_out_belvifen.Add(
                    string.Format("({0}~{1})+{2}{3}{4}", wire.minimum, wire.maximum, wire.bias, err_str2, delay_str)
                    );

                // Lets the node loop see that this wire is already declared.
                wire_decls.Add(pair.local);
            }

            decl_comma = false;
            for (int i = 0; i < args.Count; ++i)
            {
                {
                    string param_str = "";
                    // A comment is added only when the params_belvifen entry is non-empty, so the
                    // clock line and the null-port lines carry none.
                    param_str = params_belvifen[i].Length == 0 ? "" : "\t// " + params_belvifen[i];
                    if (args[i] != "")
                    {
                        // The list is closed with ");" on the last input only when no outputs
                        // follow; otherwise the line ends with a comma. Example: inputs a and b
                        // with no outputs give "a," and "b);".
                        if (i < args.Count - 1 || params_vlog.Count != 0)
                        {
                            src_local += args[i] + "," + param_str + "\r\n";
                        }
                        else
                        {
                            src_local += args[i] + ");" + param_str + "\r\n" + "\r\n";
                        }
                        decl_comma = true;
                    }
                    else if (i < args.Count - 1 || params_vlog.Count != 0)
                    {
                        // Constant ports contribute only their comment text, with no declaration
                        // and no comma.
                        src_local += param_str + "\r\n";
                    }
                    else
                    {
                        src_local += param_str + "\r\n" + "\r\n";
                    }
                }
            }

            // Outputs come after all inputs. Only the last output closes the port list.
            for (int j = 0; j < params_vlog.Count; ++j)
            {
                if (j < params_vlog.Count - 1)
                {
                    src_local += params_vlog[j] + ",\t// " + params_out_belvifen[j] + "\r\n";
                }
                else
                {
                    src_local += params_vlog[j] + ");\t// " + params_out_belvifen[j] + "\r\n" + "\r\n";
                }
                decl_comma = true;
            }

            // Covers a module with no ports written, so the module header still gets its closing
            // ");".
            if (!decl_comma)
            {
                src_local += ");\r\n";
            }


            //子モジュールの出力ポートと配線を結ぶワイヤ宣言を行う
            child_wires = new List<Wire>();
            // Each child module becomes one instance named u followed by its id, with named
            // connections of the form .local(external).
            foreach (Module module1 in module.modules)
            {
                List<string> pairs = new List<string>();
                foreach (WirePair pair in module1.inports)
                {
                    if (pair.local != null && pair.local.width == 0) { continue; } // local 始点の定数入力ポートは接続しない
                    // Inactive child inputs are not connected. Constant child inputs were skipped
                    // just above.
                    if (pair.local != null && !pair.local.active) { continue; }
                    // A missing wire on either side is written by the placeholder text, so the
                    // instance line is still produced.
                    string ex_name = pair.external != null ? pair.external.name : "null";
                    string local_name = pair.local != null ? pair.local.name : "null";
                    pairs.Add("." + local_name + "(" + ex_name + ")");
                }
                // A synchronous child has its clock port tied to this module's signal named clock.
                if (module1.sync)
                {
                    pairs.Add(".clock(" + "clock" + ")");
                }
                foreach (WirePair pair in module1.outports)
                {
                    if (pair.local != null && pair.local.width == 0) { continue; } // local 終点の定数出力ポートは接続しない
                    string ex_name = pair.external != null ? pair.external.name : "null";
                    string local_name = pair.local != null ? pair.local.name : "nul";
                    pairs.Add("." + local_name + "(" + ex_name + ")");

                    // needs_none is reset for each child output. It turns true when the external
                    // wire is one of this module's own outputs. That wire is already declared in
                    // the port list, so it is not added to child_wires.
                    needs_none = false;
                    foreach (WirePair pair2 in module.outports)
                    {
                        if (pair2.local == pair.external)
                        {
                            needs_none = true; break;
                        }
                    }
                    if (!needs_none && pair.external != null)
                    {
                        child_wires.Add(pair.external);
                    }
                }

                // A child with no connected ports gets no instance line at all.
                if (pairs.Count != 0)
                {
                    src_local += string.Format("\t{0} u{1}(", module1.name, module1.id);
                    for (int j = 0; j < pairs.Count; ++j)
                        if (j < pairs.Count - 1)
                        {
                            src_local += pairs[j] + ", ";
                        }
                        else
                        {
                            src_local += string.Format("{0});\r\n", pairs[j]);
                        }
                }
            }

            foreach (Wire wire2 in child_wires)
            {
                // An inactive wire gets "!" at the end of its comment.
                string str_active = wire2.active ? "" : "!";
                if (wire2.width == 0) { continue; }  // 定数は省く
                string sign_str = "";
                sign_str = wire2.sd ? "signed " : "";
                string err_str = "";
                err_str = wire2.certain ? "" : ", e";
                // delay_str starts as the active marker, so the "!" is written even when there is
                // no delay.
                string delay_str = str_active;
                if (wire2.clock_delay != 0 || wire2.logic_delay != 0.0)
                {
                    delay_str = string.Format(" @({0}, {1}){2}", wire2.clock_delay, wire2.logic_delay, str_active);
                }

                // Same "(min~max)+bias" comment format as the ports, with the error mark, the
                // delay and the active marker after it.
                string wire_param_str = string.Format("({0}~{1})+{2}{3}{4}",
                    wire2.minimum, wire2.maximum, wire2.bias, err_str, delay_str);
                src_local += string.Format("{0}\twire {1}{2} {3};\t// {4}\r\n", warnings, sign_str, Uty.vect_str(wire2.width), wire2.name, wire_param_str);
            }

            //配線の等式出力
            foreach (Node node in module.nodes)
            {
                Wire left_wire = node.left_wire;
                // A node with no target wire carries a remark, and its rem text is copied verbatim
                // into the body.
                if (left_wire == null) { src_local += string.Format("{0}\r\n", node.rem); continue; }

                // Each right operand's width, minus st_left and st_right, must stay positive.
                // Example: width 8 with st_left 4 and st_right 4 gives 0 and logs an error to
                // list, but writing goes on. This check runs before the active test, so inactive
                // nodes are checked too.
                foreach (ModWire right_wire in node.right_wires)
                {
                    if (right_wire.wire != null && right_wire.wire.width != 0
                        && right_wire.wire.width - right_wire.st_left - right_wire.st_right <= 0)
                    {
                        list.Add("*** error(make_vlog): width of right wire(" + right_wire.fstr(list) + ") <= 0");
                    }
                }

                if (!left_wire.active) { continue; }

                string str_active = left_wire.active ? "" : "!";
                if (left_wire.width == 0) { continue; } // 定数は省く
                string sign_str = "";
                sign_str = left_wire.sd ? "signed " : "";
                string delay_str = "";
                if (left_wire.clock_delay != 0 || left_wire.logic_delay != 0.0)
                {
                    delay_str = string.Format(" @({0}, {1})", left_wire.clock_delay, left_wire.logic_delay);
                }
                string wire_param_str = string.Format("\t//({0}~{1})+{2}{3}{4}", left_wire.minimum, left_wire.maximum, left_wire.bias,
                        left_wire.certain ? "" : ", e", str_active);

                // A combinational target that is an output port gets an "assign". Any other
                // combinational target is declared with an initializer, as in "wire [..] x =
                // expr;".
                if (!left_wire.registered)
                {
                    delay_str = left_wire.clock_delay != 0 || left_wire.logic_delay != 0.0
                        ? string.Format(" @({0}, {1})", left_wire.clock_delay, left_wire.logic_delay)
                        : "";
                    wire_param_str = string.Format("\t//({0}~{1})+{2}{3}{4}",
                        left_wire.minimum, left_wire.maximum, left_wire.bias,
                        left_wire.certain ? "" : ", e", str_active);

                    // wire_decls holds only output ports, so the test tells an already-declared
                    // port apart from an internal net.
                    if (wire_decls.Contains(left_wire))
                    {
                        src_local += string.Format("{0}\tassign {1} = {2};{3}{4}\r\n", warnings, left_wire.name, node.eq_str(left_wire.width, left_wire.sd, eiviron, list), wire_param_str, delay_str);
                    }
                    else
                    {
                        src_local += string.Format("{0}\twire {1}{2} {3} = {4};{5}{6}\r\n", warnings, sign_str, Uty.vect_str(left_wire.width), left_wire.name, node.eq_str(left_wire.width, left_wire.sd, eiviron, list), wire_param_str, delay_str);
                    }
                }
                else
                {
                    if (!wire_decls.Contains(left_wire))
                    {
                        src_local += string.Format("{0}\treg {1}{2} {3};{4}{5}\r\n", warnings, sign_str, Uty.vect_str(left_wire.width), left_wire.name, wire_param_str, delay_str);
                    }

                    // node.eq_str receives the target's width and signedness along with eiviron
                    // and list to render the right-hand side.
                    dff += string.Format("\t{0}\t{1} <= {2};{3}{4}\r\n", warnings, left_wire.name, node.eq_str(left_wire.width, left_wire.sd, eiviron, list), wire_param_str, delay_str);
                }
            }
            // The always block is written only when at least one registered node exists. It is
            // clocked on the rising edge of the signal named clock.
            if (dff != "")
            {
                src_local += "\talways@(posedge clock) begin\r\n";
                src_local += dff;
                src_local += "\tend\r\n";
            }
            src_local += "endmodule\r\n" + "\r\n";

            // The header lines are put in front of this module's text unless module.users is set.
            if (!module.users)
            {
                src += Uty.header1 + Uty.header2 + Uty.header3;
            }
            src += src_local;

            // Children are written after their parent, depth first. A Module object listed under
            // several parents is written once for each listing.
            foreach (Module module1 in module.modules)
            {
                src += make_vlog(module1);
            }
            return src;

        }

        //ノードのテキスト表示
        public string node_report(Module top_module, int level)
        {
            // Builds an indented listing. The module line uses the current level, and its
            // equations and child modules use one more. Example: at level 0, the equations of
            // "top" are indented by space_str(1).
            string ret_str = null;
            string indent = Uty.space_str(level);
            Node node = null;
            ret_str = string.Format("{0}module {1}\r\n", indent, top_module.name);

            level += 1;

            for (int i = 0; i < top_module.nodes.Count; ++i)
            {
                node = top_module.nodes[i];
                // Remark nodes, which have no target wire, are left out here, unlike in make_vlog.
                if (node.left_wire == null) { continue; }
                ret_str += string.Format("{0}{1} = {2}\t// {3}\r\n",
                    Uty.space_str(level), node.left_wire.name, node.eq_str(node.left_wire.width, node.left_wire.sd, eiviron, list), node.left_wire.range_str);

            }
            foreach (Module module1 in top_module.modules)
            {
                ret_str += node_report(module1, level);
            }
            return ret_str;
        }

        //配線の活性化処理
        public void clear_active(Module module, IndentedList list)
        {
            // Resets the active flag on both sides of every port and on every node target,
            // recursively. back_activate stops at wires already active, so this must run first to
            // let a new walk reach everything.
            foreach (WirePair pair in module.inports)
            {
                if (pair.local != null) { pair.local.active = false; }
                if (pair.external != null) { pair.external.active = false; }
            }
            foreach (WirePair pair in module.outports)
            {
                if (pair.local != null) { pair.local.active = false; }
                if (pair.external != null) { pair.external.active = false; }
            }
            foreach (Node node in module.nodes)
            {
                if (node.left_wire != null) { node.left_wire.active = false; }
            }
            foreach (Module module1 in module.modules)
            {
                clear_active(module1, list);
            }
        }

        public void back_activate(Wire wire, IndentedList list)
        {
            // The early return on an active wire keeps each wire to a single visit and also ends
            // the recursion on cyclic wiring.
            if (wire.active) { return; }
            wire.active = true;
            // A wire driven by a node activates every wire on that node's right side. A wire fed
            // by an input port follows the external side when pair.io is set and the local side
            // otherwise. A wire with neither stays activated alone.
            if (wire.src != null)
            {
                foreach (ModWire right_wire in wire.src.right_wires)
                {
                    if (right_wire.wire != null)
                    {
                        back_activate(right_wire.wire, list);
                    }
                }
            }
            else if (wire.inport != null)
            {
                WirePair pair = wire.inport;
                if (pair.io)
                {
                    back_activate(pair.external, list);
                }
                else
                {
                    back_activate(pair.local, list);
                }
            }
        }
        //入力ポートに入ってくる型式の配線の探索
        public bool bp_is_type(WirePair pair)
        {
            // A port counts as a type only if its local wire has no destinations and every outport
            // pair below it is a type too. A true result is cached in is_type, so later calls
            // return at once.
            if (pair.local.dests.Count != 0) { return false; }
            if (pair.local.is_type) { return true; }
            foreach (WirePair pair1 in pair.local.outports)
            {
                // A false result returns at the first failing child. Children checked before it
                // keep the true flag they were given.
                if (!bp_is_type(pair1)) { return false; }
                pair1.local.is_type = true;
            }
            pair.local.is_type = true;
            return true;
        }
        /// <summary>
        /// Runs the check for each input of the top module and stores the result on its local wire,
        /// so false results are recorded as well.
        /// </summary>
        public void bp_is_type(Module top_module)
        {
            WirePair pair = null;
            foreach (WirePair pair1 in top_module.inports)
            {
                pair = pair1;
                pair.local.is_type = bp_is_type(pair);
            }
        }

        //ツリーの表示

        public void disp_root_terms(Proc entry)
        {
        }

        public void compile1()
        {
            Proc root = null;
            List<Term> terms = null;

            // compile_init runs before the root Proc is built, so parsing starts from its setup.
            compile_init();
            // The root procedure has level -1 and the name "_root". parse fills its root_terms.
            root = new Proc(eiviron, compile_errors, list, -1);
            root.level = -1;
            root.name = "_root";
            parse(root);

            // optimize1, optimize3 and optimize4 return replacement terms, so the term list is
            // rebuilt after each of them. optimize2 works on the terms in place, and its results
            // are not collected.
            terms = new List<Term>();
            foreach (Term term in root.root_terms.terms)
            {
                terms.Add(optimize1(term));
            }
            root.root_terms.terms.Clear();
            foreach (Term term in terms)
            {
                root.root_terms.terms.Add(term);
            }

            foreach (Term term in root.root_terms.terms)
            {
                optimize2(term);
            }

            // The same temporary list is cleared and reused for each rebuild.
            terms.Clear();
            foreach (Term term in root.root_terms.terms)
            {
                terms.Add(optimize3(term));
            }
            root.root_terms.terms.Clear();
            foreach (Term term in terms)
            {
                root.root_terms.terms.Add(term);
            }

            terms.Clear();
            foreach (Term term in root.root_terms.terms)
            {
                terms.Add(optimize4(term));
            }
            root.root_terms.terms.Clear();
            foreach (Term term in terms)
            {
                root.root_terms.terms.Add(term);
            }

            // term2func, make_ioports and compile_commons.make run in that order. make's result
            // sets use_entry_editor, and compile2 runs only when a procedure entry was found.
            term2func(root);
            root.make_ioports();
            use_entry_editor = compile_commons.make(root, list);
            if (compile_commons.proc_entry != null)
            {
                compile2();
            }
        }

        public string set_external_inlinks(Func top_func, CompileCommons compile_commons, Module module)
        {
            // ex_count numbers the new external links across inports and outports together.
            // Example: two matched inports and one outport give ext1, ext2 and ext3.
            int i, ex_count;
            bool found;
            Link ex_link, ex_link2;
            ex_count = 1;

            foreach (Port port1 in top_func.inports)
            {
                found = false;

                // Every commons inport whose name matches gets a new link. If several share the
                // name, the last one stays on the port and the counter still advances for each.
                foreach (Link link in compile_commons.inports)
                {
                    if (link.name == port1.name)
                    {
                        found = true;
                        i = ex_count;
                        ex_count = ex_count + 1;
                        ex_link = new Link("ext" + i, module);
                        // The external link takes the properties of the matching commons link and
                        // is marked as specified.
                        ex_link.copy_prop(link);
                        ex_link.specified = true;
                        port1.link = ex_link;
                        // The port's own inport function gets the same link, so the port and the
                        // function inside see one link.
                        port1.func.inports[0].link = (ex_link);
                    }
                }
                if (!found)
                {
                    // An unmatched inport is reported on dummy_module.errors at the top function's
                    // line.
                    dummy_module.errors.Add(top_func.ln, "inport(" + port1.name + ") not set");
                }
            }

            // Outports get fresh links without copied properties and need no match.
            foreach (Port port3 in top_func.outports)
            {
                i = ex_count;
                ex_count = ex_count + 1;
                ex_link2 = new Link("ext" + i, module);
                port3.link = ex_link2;
                port3.func.outports[0].link = (ex_link2);
            }


            // The result is the empty string in every case; problems go to the error list.
            return "";
        }

        /// <summary>
        /// Builds the Func of a procedure. Its ports reach the links inside through inport and
        /// outport functions; each node becomes a child Func when it calls a procedure, otherwise a
        /// standard function. A child's ports are linked here, in the caller's links.
        /// </summary>
        public Func make_fd(Proc proc, Errors compile_errors, Func parent_func, AllocProc alloc_proc)
        {
            Func func, child;
            Port port;
            Proc callee;
            int i;
            List<Link> defined_links = new List<Link>();
            List<Link> undefined_links = new List<Link>();
            // A child built for a call site takes the call's line number. A top-level procedure
            // uses its own.
            int ln = alloc_proc != null ? alloc_proc.ln : proc.ln;

            func = new Func(proc.name, ln);
            func.coder = Coders.fd_coder;
            // The new Func is attached to its parent before its body is built, so children appear
            // in their parent's funcs in call order.
            if (parent_func != null)
            {
                parent_func.funcs.Add(func);
            }

            // Inports first, so the body finds its inputs defined; outports next, so their
            // links wait in undefined_links until the body defines them.
            foreach (Var invar in proc.inports)
            {
                port = new Port(invar.name, func);
                port.func = alloc_std_func(func, "inport", null, new List<Var> { invar },
                    defined_links, undefined_links, compile_errors, proc.ln);
                func.inports.Add(port);
            }
            foreach (Var outvar in proc.outports)
            {
                port = new Port(outvar.name, func);
                port.func = alloc_std_func(func, "outport", new List<Var> { outvar }, null,
                    defined_links, undefined_links, compile_errors, proc.ln);
                func.outports.Add(port);
            }

            foreach (AllocProc ap in proc.alloc_procs)
            {
                // A call of the procedure's own name means the standard function of that name.
                callee = ap.name == proc.name ? null : proc.search(ap.name);
                if (callee == null)
                {
                    // Names that are neither procedures nor standard functions were reported when
                    // the node was allocated.
                    alloc_std_func(func, ap.name, ap.invars, ap.outvars, defined_links, undefined_links, compile_errors, ap.ln);
                    continue;
                }
                // Each make_fd call makes its own link lists, so names inside the callee are
                // resolved apart from the caller's.
                child = make_fd(callee, compile_errors, func, ap);
                // A count mismatch is reported, but linking still goes on over the shorter of the
                // two lists.
                if (ap.invars.Count != child.inports.Count)
                    compile_errors.Add(ap.ln, string.Format("number of inlinks({0}) not match inports({2}) of function({1})",
                        ap.invars.Count, ap.name, child.inports.Count));
                for (i = 0; i < child.inports.Count && i < ap.invars.Count; ++i)
                {
                    port = child.inports[i];
                    // A null argument leaves that child inport unlinked.
                    if (ap.invars[i] == null) { continue; }
                    port.link = get_inlink(func, ap.invars[i], false, defined_links, undefined_links, "D", list, compile_errors, ap.ln);
                    if (port.link == null)
                    {
                        // Temporary variables without a link give no error.
                        if (!ap.invars[i].is_tmp)
                            compile_errors.Add(ap.ln, "illegal link(" + ap.invars[i].name + ")");
                        continue;
                    }
                    // The child's inport function shares the caller's link, and the child Func is
                    // recorded as one of that link's destinations.
                    port.func.inports[0].link = port.link;
                    port.link.dests.Add(child);
                }
                for (i = 0; i < child.outports.Count && i < ap.outvars.Count; ++i)
                {
                    port = child.outports[i];
                    if (ap.outvars[i] == null) { continue; }
                    port.link = get_outlink(func, ap.outvars[i].name, defined_links, undefined_links, "A", dummy_module, ap.ln);
                    if (port.link == null)
                    {
                        compile_errors.Add(ap.ln, "outlink(" + ap.outvars[i].name + ") has no link");
                        continue;
                    }
                    // The child's outport function shares the link, and the child becomes that
                    // link's source.
                    port.func.outports[0].link = port.link;
                    port.link.src = child;
                }
            }
            return func;
        }

        // func_name(inlinks) = (outlinks) という、簡潔な記述から extern func インスタンスの生成を行う
        public unsafe Func alloc_std_func(Func parent_func, string name, List<Var> innames, List<Var> outnames,
            List<Link> defined_links, List<Link> undefined_links, Errors compile_errors, int ln)
        {
            StdFunc f1 = null;
            int i;
            Func f = null;
            Port port;
            bool outlink_entry_mode = false;
            // outlink_entry_mode is true only for the "outport" function and is passed to
            // get_inlink for each of its inputs.
            if (name == "outport")
            {
                outlink_entry_mode = true;
            }

            // Only the first standard function with a matching name is used. If none matches, the
            // method returns null and adds no Func.
            for (int j = 0; j < Uty.std_funcs.Length; ++j)
            {
                f1 = Uty.std_funcs[j];
                if (f1.name != name) { continue; }

                f = new Func(name, ln);

                // 関数が引いている変数の個数のエラチェック
                if (innames != null)
                    if (innames.Count != f1.invar_names.Count)
                        compile_errors.Add(ln, string.Format("number of inlinks({0}) not match inports({2}) of function({1})",
                            innames.Count, name, f1.invar_names.Count));
                if (outnames != null && outnames.Count > f1.outvar_names.Count)
                    compile_errors.Add(ln, string.Format("excess number of outlinks({0}) for outports({2}) of function({1})",
                        outnames.Count, name, f1.outvar_names.Count));

                // (+, a, b, ...) -> (ret)
                //
                //     < inport * n >
                //
                for (i = 0; i < f1.invar_names.Count; ++i)
                {
                    // Ports are made from the standard function's declared names, and all of them
                    // are created even when left unlinked.
                    port = new Port(f1.invar_names[i]);
                    f.inports.Add(port);
                    if (innames == null) { continue; }
                    if (i >= innames.Count) { continue; }
                    if (innames[i] == null) { continue; }
                    port.link = (get_inlink(parent_func, innames[i], outlink_entry_mode, defined_links, undefined_links, "D", list, compile_errors, ln));
                    if (port.link == null)
                    {
                        if (!innames[i].is_tmp)
                            compile_errors.Add(ln, "illegal link(" + innames[i].name + ")");
                        continue;
                    }
                    // The new Func becomes a destination of each linked input.
                    port.link.dests.Add(f);
                }
                //
                //      < outport * n >
                //
                for (i = 0; i < f1.outvar_names.Count; ++i)
                {
                    port = new Port(f1.outvar_names[i]);
                    f.outports.Add(port);
                    if (outnames == null) { continue; }
                    if (i >= outnames.Count) { continue; }
                    if (outnames[i] == null) { continue; }
                    port.link = (get_outlink(parent_func, outnames[i].name, defined_links, undefined_links, "A", dummy_module, ln));
                    if (port.link == null)
                    {
                        compile_errors.Add(ln, "outlink(" + outnames[i].name + ") has no link");
                        continue;
                    }
                    // The new Func becomes the source of each linked output link.
                    port.link.src = (f);
                }


                f.coder = f1.coder;



                // parent_func must not be null here. The Func is added to it and returned.
                parent_func.funcs.Add(f);

                return f;

            }

            return null;
        }
    }
}
