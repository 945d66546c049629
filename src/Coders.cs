/*
 * Generates the logic for each kind of func in a dataflow graph. Every coder is a static method
 * with the same signature: it reads the links on a func's ports, emits wires and nodes into a
 * Module, and returns true only when it coded the func in that call. Most coders start with
 * io_check, which returns false while the func is done or an input link is still unspecified.
 * Because of that, a driver such as fd_coder can repeat passes until none succeeds. Harder cases
 * build a child Module, import inputs with make_inlink, compute into a local out link, bind it
 * with set_outlink and close it with finish.
 */
using System;
using System.Collections.Generic;

namespace BELVIFEN
{
	public class Coders
	{
		/// <summary>
		/// Shared constant wires, static so that any coder can reach them. Each construction of a
		/// Coders object builds new wire objects and assigns them here, so code that still holds an
		/// earlier object keeps using that one.
		/// </summary>
		public static Wire zero_wire;
		public static Wire szero_wire;
		public static Wire one_wire;

		public string coders_text;
		public Eiviron eiviron;

		/// <summary>
		/// A wire whose minimum and maximum are both 0 has no variable part, so its value is its
		/// bias; of_coder reads a constant flag the same way. That makes zero_wire stand for 0 and
		/// one_wire for 1. szero_wire is built by the signed-literal constructor alone, with no
		/// range fields set afterwards.
		/// </summary>
		public Coders(Eiviron eiviron)
		{
			this.eiviron = eiviron;
			this.coders_text = "";

			zero_wire = new Wire("1'd0", true, 0, 0, 0, null);
			szero_wire = new Wire("1'sd0", true, 0, 0, 0, null);
			zero_wire.bias = 0;
			zero_wire.minimum = 0;
			zero_wire.maximum = 0;
			zero_wire.done = true;
			one_wire = new Wire("1'd1", null);
			one_wire.bias = 1;
			one_wire.minimum = 0;
			one_wire.maximum = 0;
			one_wire.done = true;
		}

		/// <summary>
		/// Binds a graph input to a module input port. The source link o comes from the func's
		/// first inport and the destination l from its first outport. The mantissa and every side
		/// wire present on o are registered through add_inport. Any side wire that o lacks is set
		/// to null on l, so l ends up with exactly o's set of exp, of, uf and nan wires. The method
		/// returns false with nothing changed while the func is done, either link is missing, or o
		/// is not yet specified.
		/// </summary>
		public static bool inport_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link l = null;
			Link o = null;
			
			if(top_func.done)
			{
				return false;
			}
			int coder_ln = top_func.ln;
			// A port with no link of its own may point at another func. In that case the first
			// inport link of that func is used, looking only one step away.
			o = top_func.inports[0].link;
			if(o == null)
			{
				if(top_func.inports[0].func != null)
				{
					o = top_func.inports[0].func.inports[0].link;
				}
			}
			if(o == null)
			{
				return false;
			}
			l = top_func.outports[0].link;
			if (l == null)
			{
				return false;
			}

			if (!o.specified)
			{
				return false;
			}

			// The mantissa is always registered. The four side wires then follow one after
			// another, each in the same pattern.
			top_module.add_inport(o.man, l.man);
			if (o.exp != null)
			{
				// A wire that l already has is kept; only a missing one is created, named after
				// l's mantissa plus a suffix. For example, with l.man named x the new exponent
				// wire is x_exp.
				if (l.exp != null) { }
				else
				{
					l.exp = new Wire(l.man.name + "_exp", true, top_module);
				}
				top_module.add_inport(o.exp, l.exp);
			}
			else
			{
				// Set to null so that l carries an exponent exactly when o does, and not one left
				// over from earlier.
				l.exp = null;
			}
			if (o.of != null)
			{
				if (l.of != null) { }
				else
				{
					l.of = new Wire(l.man.name + "_of", true, top_module);
				}
				top_module.add_inport(o.of, l.of);
			}
			else
			{
				l.of = null;
			}
			if (o.uf != null)
			{
				if (l.uf != null) { }
				else
				{
					l.uf = new Wire(l.man.name + "_uf", true, top_module);
				}
				top_module.add_inport(o.uf, l.uf);
			}
			else
			{
				l.uf = null;
			}
			if (o.nan != null)
			{
				if (l.nan != null) { }
				else
				{
					l.nan = new Wire(l.man.name + "_nan", true, top_module);
				}
				top_module.add_inport(o.nan, l.nan);
			}
			else
			{
				l.nan = null;
			}
			// Precision follows the certain flag. Certain links carry guaranteed_bits and
			// uncertain ones carry error_ratio, and only the field that the flag selects is
			// copied.
			l.certain = o.certain;
			if (l.certain)
			{
				l.guaranteed_bits = o.guaranteed_bits;
			}
			else
			{
				l.error_ratio = o.error_ratio;
			}
			// Marking l specified is what later lets funcs that read l pass their io_check.
			// Setting done keeps this func from being coded again on a later pass.
			l.specified = true;
			top_func.done = true;
			return true;
		}

		/// <summary>
		/// Binds a computed link to a module output port, mirroring inport_coder: in_link is the
		/// driving value and o is the port's link. The value must already be specified. The
		/// mantissa and side wires go through add_outport, and o ends with exactly the side wires
		/// in_link has. The method returns false without changes when the func is done, when
		/// in_link is missing or unspecified, or when no output link can be found.
		/// </summary>
		public static bool outport_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link = null;
			Link o = null;

			if(top_func.done)
			{
				return false;
			}
			int coder_ln = top_func.ln;
			if (top_func.inports[0].link == null || !top_func.inports[0].link.specified)
			{
				return false;
			}
			// If the outport has no link of its own, it borrows the link on the first outport of
			// the func it points to. It also stores that link, so later lookups through this port
			// find it directly.
			o = top_func.outports[0].link;
			if(o == null)
			{
				if(top_func.outports[0].func!=null)
				{
					o = top_func.outports[0].func.outports[0].link;
					top_func.outports[0].link = o;
				}
			}
			if (o == null)
			{
				return false;
			}
			in_link = top_func.inports[0].link;
			if (in_link == null)
			{
				return false;
			}
			if (!in_link.specified)
			{
				return false;
			}
			top_module.add_outport(o.man, in_link.man);
			// Each side wire follows the same pattern: reuse o's wire or create one named from o's
			// mantissa, register the pair, or set o's wire to null when the input has none.
			if (in_link.exp != null)
			{
				if (o.exp != null) { }
				else
				{
					o.exp = new Wire(o.man.name + "_exp", true, top_module);
				}
				top_module.add_outport(o.exp, in_link.exp);
			}
			else
			{
				o.exp = null;
			}
			if (in_link.of != null)
			{
				if (o.of != null) { }
				else
				{
					o.of = new Wire(o.man.name + "_of", true, top_module);
				}
				top_module.add_outport(o.of, in_link.of);
			}
			else
			{
				o.of = null;
			}
			if (in_link.uf != null)
			{
				if (o.uf != null) { }
				else
				{
					o.uf = new Wire(o.man.name + "_uf", true, top_module);
				}
				top_module.add_outport(o.uf, in_link.uf);
			}
			else
			{
				o.uf = null;
			}
			if (in_link.nan != null)
			{
				if (o.nan != null) { }
				else
				{
					o.nan = new Wire(o.man.name + "_nan", true, top_module);
				}
				top_module.add_outport(o.nan, in_link.nan);
			}
			else
			{
				o.nan = null;
			}
			// Precision is copied in the same way as in inport_coder, with the certain flag
			// choosing between guaranteed_bits and error_ratio.
			o.certain = in_link.certain;
			if (o.certain)
			{
				o.guaranteed_bits = in_link.guaranteed_bits;
			}
			else
			{
				o.error_ratio = in_link.error_ratio;
			}
			o.specified = true;
			top_func.done = true;
			return true;
		}

		/// <summary>
		/// Plain assignment: the output takes the input's value, precision and side wires. For each
		/// side wire present on the input, a fresh output wire is created, named from out_link plus
		/// a suffix, given the input wire's properties through copy, and driven by a let. Side
		/// wires the input lacks are left on out_link as they were.
		/// </summary>
		public static bool let_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link = null; ;
			Link out_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			out_link = func.outports[0].link;
			out_link.certain = in_link.certain;
			if (out_link.certain)
			{
				out_link.guaranteed_bits = in_link.guaranteed_bits;
			}
			else
			{
				out_link.error_ratio = in_link.error_ratio;
			}
			// copy plays the role that the explicit minimum, maximum and bias settings play in
			// neg_coder. let then emits the assignment through a ModWire view of the input
			// mantissa.
			out_link.man.copy(in_link.man);
			module.let(out_link.man, module.mod_wire(in_link.man));
			if (in_link.exp != null)
			{
				out_link.exp = new Wire(out_link.name + "_exp", module);
				out_link.exp.copy(in_link.exp);
				module.let(out_link.exp, module.mod_wire(in_link.exp));
			}
			if (in_link.of != null)
			{
				out_link.of = new Wire(out_link.name + "_of", module);
				out_link.of.copy(in_link.of);
				module.let(out_link.of, module.mod_wire(in_link.of));
			}
			if (in_link.uf != null)
			{
				out_link.uf = new Wire(out_link.name + "_uf", module);
				out_link.uf.copy(in_link.uf);
				module.let(out_link.uf, module.mod_wire(in_link.uf));
			}
			if (in_link.nan != null)
			{
				out_link.nan = new Wire(out_link.name + "_nan", module);
				out_link.nan.copy(in_link.nan);
				module.let(out_link.nan, module.mod_wire(in_link.nan));
			}
			func.done = true;

			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Negation. The range is mirrored around zero: an input with minimum 2, maximum 5 and bias
		/// 3 gives minimum -5, maximum -2 and bias -3. The exponent and NaN wires pass through
		/// unchanged, because negating a mantissa changes neither its scale nor whether it is NaN.
		/// </summary>
		public static bool neg_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link = null; ;
			Link out_link = null;

			if (!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			out_link = func.outports[0].link;
			out_link.certain = in_link.certain;
			if (out_link.certain)
			{
				out_link.guaranteed_bits = in_link.guaranteed_bits;
			}
			else
			{
				out_link.error_ratio = in_link.error_ratio;
			}
			// Minimum and maximum swap roles as well as signs, so the new minimum still lies below
			// the new maximum.
			out_link.man.minimum = -in_link.man.maximum;
			out_link.man.maximum = -in_link.man.minimum;
			out_link.man.bias = -in_link.man.bias;
			module.let_neg(out_link.man, module.mod_wire(in_link.man));
			if (in_link.exp != null)
			{
				out_link.exp = new Wire(out_link.name + "_exp", module);
				out_link.exp.copy(in_link.exp);
				module.let(out_link.exp, module.mod_wire(in_link.exp));
			}
			// Overflow and underflow trade places. A value beyond the top of the range lies beyond
			// the bottom once negated, so the input's of drives the output's uf and the input's uf
			// drives the output's of.
			if (in_link.of != null)
			{
				out_link.uf = new Wire(out_link.name + "_uf", module);
				out_link.uf.copy(in_link.of);
				module.let(out_link.uf, module.mod_wire(in_link.of));
			}
			if (in_link.uf != null)
			{
				out_link.of = new Wire(out_link.name + "_of", module);
				out_link.of.copy(in_link.uf);
				module.let(out_link.of, module.mod_wire(in_link.uf));
			}
			if (in_link.nan != null)
			{
				out_link.nan = new Wire(out_link.name + "_nan", module);
				out_link.nan.copy(in_link.nan);
				module.let(out_link.nan, module.mod_wire(in_link.nan));
			}
			func.done = true;

			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Shared body of the six comparison coders. The ope string chooses the operand order and
		/// the two flags passed to compare. The result goes to the func's output mantissa, and the
		/// output's precision fields are not set here.
		/// </summary>
		public static bool cmp_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors, string ope)
		{
			Module work_module;
			Link in1_link = null; ;
			Link in2_link = null;
			Link out_link = null; ;
			Link link1, link2;
			work_module = null;

			if (!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			
			// Any side wire on either input, even a constant one, moves the comparison into a
			// child module named "_" plus ope, into which the inputs are imported. Without side
			// wires, compare writes straight into the func's own output link.
			if(in1_link.of!=null||in1_link.uf!=null||in1_link.nan!=null||
				in2_link.of!=null||in2_link.uf!=null||in2_link.nan!=null||
				in1_link.exp != null || in2_link.exp != null)
			{
				work_module = new Module("_" + ope, module, list, eiviron, coder_errors, coder_ln);
				link1 = work_module.make_inlink("in1", func.inports[0].link);
				link2 = work_module.make_inlink("in2", func.inports[1].link);
				out_link = new Link("out", work_module);
			}
			else
			{
				work_module = module;
				link1 = func.inports[0].link;
				link2 = func.inports[1].link;
				out_link = func.outports[0].link;
			}

			// lt_le_left is true exactly for ge, le and ne, which are the complements of lt, gt
			// and eq. eq_ne is true for eq and ne.
			bool lt_le_left;
			if(ope=="ge"||ope=="le"||ope=="ne")
			{
				lt_le_left = true;
			}
			else
			{
				lt_le_left = false;
			}

			bool eq_ne;
			if(ope=="eq"||ope=="ne")
			{
				eq_ne = true;
			}
			else
			{
				eq_ne = false;
			}

			// gt and le swap their operands, so a > b is coded as b < a and a <= b as b >= a.
			// Tracing all six cases gives lt(a,b,false,false), ge(a,b,true,false),
			// gt(b,a,false,false), le(b,a,true,false), eq(a,b,false,true) and ne(a,b,true,true).
			Link l, r;
			if(ope=="gt"||ope=="le")
			{
				l = link2;
				r = link1;
			}
			else
			{
				l = link1;
				r = link2;
			}

			work_module.compare(out_link, l, r, lt_le_left, eq_ne);
			// Only the child-module path needs binding and closing. On the direct path, compare
			// has already written the func's output link.
			if(work_module != module)
			{
				work_module.set_outlink(func.outports[0].link, out_link, list);
				work_module.finish();
			}

			func.outports[0].link.specified = true;
			func.done = true;
			return true;
		}

		/// <summary>
		/// The six comparison wrappers differ only in the operator string they hand to cmp_coder.
		/// </summary>
		public static bool ge_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			return cmp_coder(module, func, list, eiviron, coder_errors, "ge");
		}

		public static bool lt_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			return cmp_coder(module, func, list, eiviron, coder_errors, "lt");
		}

		public static bool ne_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			return cmp_coder(module, func, list, eiviron, coder_errors, "ne");
		}

		public static bool eq_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			return cmp_coder(module, func, list, eiviron, coder_errors, "eq");
		}

		/// <summary>
		/// le is coded as ge with the operands swapped, pairing with ge the way gt pairs with lt.
		/// </summary>
		public static bool le_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			return cmp_coder(module, func, list, eiviron, coder_errors, "le");
		}

		/// <summary>
		/// gt is coded as lt with the operands swapped.
		/// </summary>
		public static bool gt_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			return cmp_coder(module, func, list, eiviron, coder_errors, "gt");
		}

		/// <summary>
		/// Applies a fixed list of ModWire adjustments to the first input and assigns the result to
		/// the output mantissa. The other eight inputs are parameters, read only through man.bias
		/// cast to int, so a parameter link with a variable part contributes its bias alone. None
		/// of the input's side wires or precision reach the output.
		/// </summary>
		public static bool mod_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			ModWire mod_wire;
			byte invert_not_sgn_invert_not, invert_not_sgn, invert_sgn;
			int red_ope_opa, ex_right, ex_left, neg_right, ope_a;
			bool invert_not_sgn_, invert_sgn_;
			Wire in1;
			Link out_link;
			
			if(!io_check(func, 9, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1 = func.inports[0].link.man;
			ope_a = (int)(func.inports[1].link.man.bias);
			neg_right = (int)(func.inports[2].link.man.bias);
			ex_left = (int)(func.inports[3].link.man.bias);
			ex_right = (int)(func.inports[4].link.man.bias);
			red_ope_opa = (int)(func.inports[5].link.man.bias);
			// The last three parameters act as truth flags: any nonzero bias counts as set, so a
			// bias of 2 or -1 both switch the step on.
			if (func.inports[6].link.man.bias != 0)
			{
				invert_not_sgn_invert_not = 1;
			}
			else
			{
				invert_not_sgn_invert_not = 0;
			}
			invert_not_sgn_ = (invert_not_sgn_invert_not != 0);
			if (func.inports[7].link.man.bias != 0)
			{
				invert_not_sgn = 1;
			}
			else
			{
				invert_not_sgn = 0;
			}
			invert_sgn_ = (invert_not_sgn != 0);
			if(func.inports[8].link.man.bias!=0)
			{
				invert_sgn = 1;
			}
			else
			{
				invert_sgn = 0;
			}
			bool invert_sgn_invert_sgn = (invert_sgn != 0);
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			mod_wire = module.mod_wire(in1);
			// The adjustments run in this fixed order on one ModWire, and each is skipped when its
			// parameter is 0. ope_a and neg_right feed the same ex_left and ex_right calls as the
			// next two parameters, only with the sign flipped. So ope_a = 3 calls ex_left(-3),
			// while ex_left = 3 calls ex_left(3).
			if(ope_a != 0)
			{
				mod_wire.ex_left(-ope_a);
			}
			if(neg_right != 0)
			{
				mod_wire.ex_right(-neg_right);
			}
			if(ex_left != 0)
			{
				mod_wire.ex_left(ex_left);
			}
			if(ex_right != 0)
			{
				mod_wire.ex_right(ex_right);
			}
			if(red_ope_opa != 0)
			{
				mod_wire.set_redope(red_ope_opa);
			}
			// Whatever the local names suggest, inports[6] controls invert_neg, inports[7]
			// controls a single invert_not, and inports[8] controls the pair of invert_not calls
			// below.
			if(invert_not_sgn_)
			{
				mod_wire.invert_neg();
			}
			if(invert_sgn_)
			{
				mod_wire.invert_not();
			}
			if(invert_sgn_invert_sgn)
			{
				mod_wire.invert_not();
				mod_wire.invert_not();
			}
			// Only the mantissa is assigned. The output link's exponent, flags and precision keep
			// whatever they held before.
			module.let(out_link.man, mod_wire);
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Shift coder: the first input is the value and the second is the shift amount, and both
		/// are used only through their mantissas. module.shl_all builds the shift node. The
		/// output's exponent, flag wires and precision fields are not touched here.
		/// </summary>
		public static bool shl_all_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link, shift_link;
			Link out_link = null;
			shift_link = null;
			in_link = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			shift_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			module.shl_all(out_link.man, in_link.man, shift_link.man, "work");
			
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Same shape as shl_all_coder; only the Module method differs, here shr_all. Exponents and
		/// flags of the inputs do not reach the output.
		/// </summary>
		public static bool shr_all_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link, shift_link;
			Link out_link = null;
			shift_link = null;
			in_link = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			shift_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			module.shr_all(out_link.man, in_link.man, shift_link.man, "work");
			
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Shift coder built on shl_pos. Like the other five, it changes only the output mantissa.
		/// </summary>
		public static bool shl_pos_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link, shift_link;
			Link out_link = null;
			shift_link = null;
			in_link = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			shift_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			module.shl_pos(out_link.man, in_link.man, shift_link.man, "work");
			
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Shift coder built on shr_pos, with the same port layout: the value first and the shift
		/// amount second.
		/// </summary>
		public static bool shr_pos_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link, shift_link;
			Link out_link = null;
			shift_link = null;
			in_link = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			shift_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			module.shr_pos(out_link.man, in_link.man, shift_link.man, "work");
			
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Shift coder built on shl_neg. The shift amount is read from the second input's mantissa
		/// wire, not from its bias.
		/// </summary>
		public static bool shl_neg_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link, shift_link;
			Link out_link = null;
			shift_link = null;
			in_link = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			shift_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			module.shl_neg(out_link.man, in_link.man, shift_link.man, "work");
			
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Shift coder built on shr_neg, the last of the six shift variants sharing this layout.
		/// </summary>
		public static bool shr_neg_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link, shift_link;
			Link out_link = null;
			shift_link = null;
			in_link = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			shift_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			module.shr_neg(out_link.man, in_link.man, shift_link.man, "work");
			
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Turns a mantissa and exponent pair into a plain mantissa inside a "_toint2" child
		/// module. shift_left moves the input mantissa by its exponent wire, and the new out link
		/// receives no exponent. The input's flags are not forwarded, and output precision is not
		/// set.
		/// </summary>
		public static bool toint2_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module = null;
			Link in1_link = null;
			Link out_link = null; ;

			if(!io_check(top_func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}

			int coder_ln = top_func.ln;
			work_module = new Module("_toint2", top_module, list, eiviron, coder_errors, coder_ln);
			in1_link = work_module.make_inlink("in1",top_func.inports[0].link);
			out_link = new Link("out", work_module);
			// The exponent is consumed by the shift, so the result needs no exponent of its own.
			work_module.shift_left(out_link.man, in1_link.man, in1_link.exp);
			work_module.set_outlink(top_func.outports[0].link, out_link, list);
			top_func.done = true;
			top_func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Adds two links. An exponent of width 0 is a constant, so two constant exponents, even
		/// nonzero ones such as bias 3 on both inputs, still qualify for the in-module adder. A
		/// variable exponent on either side sends the sum to a "_add" child module, where
		/// add_in_module builds it.
		/// </summary>
		public static bool add_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link = null;
			Link in2_link = null;
			Link out_link = null; ;
			Link link1, link2, link3;
			work_module = null;
			link2 = null;
			link3 = null;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			if(func.outports[0].link == null)
			{
				func.outports[0].link = new Link("out", module);
			}
			out_link = func.outports[0].link;
			// The simple in-module adder is used when both exponents are absent or zero-width. It
			// is also used in NaN-wire mode when no pairing of overflow with underflow exists. C#
			// precedence reads the condition as !nan_wire || (!(of1&&uf2) && !(uf1&&of2)).
			// Otherwise a _add submodule handles the flags.
			if((in1_link.exp == null || in1_link.exp.width == 0) && (in2_link.exp == null || in2_link.exp.width == 0))
			{
				if(!eiviron.nan_wire||
					!(in1_link.of!=null && in2_link.uf!=null)
					&&!(in1_link.uf!=null && in2_link.of!=null))
				{
					// add_smpl writes the sum straight into out_link and receives the func's line
					// number for its messages.
					module.add_smpl(out_link, in1_link, in2_link, func.ln);
					func.done = true;
					out_link.specified = true;
					return true;
				}
			}
			// Order of the child path: import the inputs as in1 and in2, build the sum into a
			// local out link, bind it to the func's output with set_outlink, then call finish.
			// done and specified are set only after the child module is closed.
			work_module = new Module("_add", module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			link1 = new Link("out", work_module);
			work_module.add_in_module(link1, link2, link3);
			work_module.set_outlink(out_link, link1, list);
			work_module.finish();
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Subtraction, with the same two paths as add_coder.
		/// </summary>
		public static bool sub_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link = null;
			Link in2_link = null;
			Link out_link = null; ;
			Link link1, link2, link3;
			int coder_ln;
			work_module = null;
			link2 = null;
			link3 = null;

			if(!io_check(top_func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			coder_ln = top_func.ln;
			in1_link = top_func.inports[0].link;
			in2_link = top_func.inports[1].link;
			if(top_func.outports[0].link == null)
			{
				top_func.outports[0].link = new Link("out", top_module);
			}
			out_link = top_func.outports[0].link;
			if((in1_link.exp == null || in1_link.exp.width == 0) && (in2_link.exp == null || in2_link.exp.width == 0))
			{
				// In NaN-wire mode the in-module subtractor is refused when both inputs carry of
				// wires or both carry uf wires. These are matching flags, where add_coder checks
				// opposite ones, because subtraction flips the second operand's sign.
				if(!eiviron.nan_wire||
					!(in1_link.of!=null && in2_link.of!=null)
					&&!(in1_link.uf!=null&&in2_link.uf!=null))
				{
					top_module.sub_smpl(out_link, in1_link, in2_link, coder_ln);
					top_func.done = true;
					out_link.specified = true;
					return true;
				}
			}

			// The child module is named "_sub" and is bound and closed in the same order as the
			// one in add_coder.
			work_module = new Module("_sub", top_module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			link1 = new Link("out", work_module);
			work_module.sub_in_module(link1, link2, link3);
			work_module.set_outlink(out_link, link1, list);
			work_module.finish();
			top_func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Two paths as in add_coder, but the in-module one is stricter: every side wire on both
		/// inputs must be absent or a constant zero. That path emits module.neg_sub on the
		/// mantissas alone. Otherwise a "_neg_sub" child module builds the result link itself
		/// through its own neg_sub, which returns the link to bind.
		/// </summary>
		public static bool neg_sub_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in1_link = null;
			Link in2_link = null;
			Module work_module = null;
			Link link1, link2, link3;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			// A side wire counts as absent when it is null, or when it has width 0 and bias 0,
			// i.e. a constant zero. A constant flag of width 0 and bias 1 still forces the child
			// module, and so does any exponent other than a constant zero.
			if((in1_link.exp == null || (in1_link.exp.width == 0 && in1_link.exp.bias == 0)) &&
				(in1_link.of == null || (in1_link.of.width == 0 && in1_link.of.bias == 0)) &&
				(in1_link.uf == null || (in1_link.uf.width == 0 && in1_link.uf.bias == 0)) &&
				(in1_link.nan == null || (in1_link.nan.width == 0 && in1_link.nan.bias == 0)) &&
				(in2_link.exp == null || (in2_link.exp.width == 0 && in2_link.exp.bias == 0)) &&
				(in2_link.of == null || (in2_link.of.width == 0 && in2_link.of.bias == 0)) &&
				(in2_link.uf == null || (in2_link.uf.width == 0 && in2_link.uf.bias == 0)) &&
				(in2_link.nan == null || (in2_link.nan.width == 0 && in2_link.nan.bias == 0)) )
			{
				if(func.outports[0].link == null)
				{
					func.outports[0].link = new Link("out", module);
				}
				module.neg_sub(func.outports[0].link.man, module.mod_wire(in1_link.man), module.mod_wire(in2_link.man));
				func.done = true;
				func.outports[0].link.specified = true;
				return true;
			}
			work_module = new Module("_neg_sub", module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			// The child's neg_sub creates and returns the "out" link, so no Link is made here
			// first.
			link1 = work_module.neg_sub("out", link2,link3);
			work_module.set_outlink(func.outports[0].link, link1, list);
			func.done = true;
			func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Same structure as neg_sub_coder, using a "_neg_add" child module when side wires are
		/// live.
		/// </summary>
		public static bool neg_add_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in1_link = null;
			Link in2_link = null;
			Module work_module = null;
			Link link1, link2, link3;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			if((in1_link.exp == null || (in1_link.exp.width == 0 && in1_link.exp.bias == 0)) &&
				(in1_link.of == null || (in1_link.of.width == 0 && in1_link.of.bias == 0)) &&
				(in1_link.uf == null || (in1_link.uf.width == 0 && in1_link.uf.bias == 0)) &&
				(in1_link.nan == null || (in1_link.nan.width == 0 && in1_link.nan.bias == 0)) &&
				(in2_link.exp == null || (in2_link.exp.width == 0 && in2_link.exp.bias == 0)) &&
				(in2_link.of == null || (in2_link.of.width == 0 && in2_link.of.bias == 0)) &&
				(in2_link.uf == null || (in2_link.uf.width == 0 && in2_link.uf.bias == 0)) &&
				(in2_link.nan == null || (in2_link.nan.width == 0 && in2_link.nan.bias == 0)) )
			{
				if(func.outports[0].link == null)
				{
					func.outports[0].link = new Link("out", module);
				}
				// The operands are swapped into sub, so the in-module path yields in2 - in1. With
				// in1 = 3 and in2 = 10, the output is 7.
				module.sub(func.outports[0].link.man, module.mod_wire(in2_link.man), module.mod_wire(in1_link.man));
				func.done = true;
				func.outports[0].link.specified = true;
				return true;
			}
			work_module = new Module("_neg_add", module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			// On the child path, neg_add builds the result and returns the link to bind, as
			// neg_sub does in neg_sub_coder.
			link1 = work_module.neg_add("out", link2,link3);
			work_module.set_outlink(func.outports[0].link, link1, list);
			func.done = true;
			func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Multiplies two links by one of three paths, tried in order. If both inputs are pure
		/// constants, they are multiplied while the logic is generated. If no input has a live side
		/// wire, both are certain, both have width, and use_logic_mul is off, the module's own mul
		/// is used. Everything else goes to a "_mul" child module, where mul_flags builds the
		/// flags. Output certainty is the AND of the inputs' certainty.
		/// </summary>
		public static bool mul_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link link1, link2;
			Link in1_link = null;
			Link in2_link = null;
			Link out_link = null; ;
			Link link3;
			int exp_max, link_shift, link_shift2, coder_ln;
			long exp_value, mant_value, certain_expsize_bias, expsize1, expsize2;
			work_module = null;
			link1 = null;
			link2 = null;
			link3 = null;

			if(!io_check(top_func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			coder_ln = top_func.ln;
			in1_link = top_func.inports[0].link;
			in2_link = top_func.inports[1].link;
			out_link = top_func.outports[0].link;
			// Pure constant means a mantissa of width 0, an exponent that is absent or of width 0,
			// and no flag wires at all. Each value is then fully given by its biases.
			if((in1_link.man.width==0 && (in1_link.exp==null || in1_link.exp.width==0)
				&& in1_link.of==null && in1_link.uf==null && in1_link.nan==null
				&& in2_link.man.width==0 && (in2_link.exp==null || in2_link.exp.width==0)
				&& in2_link.of==null && in2_link.uf==null && in2_link.nan == null))
			{ // in this case, multiple as pure number
				long l_right;
				// Despite their names, mant_value is the first input's mantissa bias and exp_value
				// is the second input's. l_right and l_right2 are their exponent biases, taken as
				// 0 when an exponent is absent.
				mant_value = in1_link.man.bias;
				exp_value = in2_link.man.bias;
				if(in1_link.exp==null)
				{
					l_right = 0;
				}
				else
				{
					l_right = in1_link.exp.bias;
				}
				long l_right2;
				if(in2_link.exp == null)
				{
					l_right2 = 0;
				}
				else
				{
					l_right2 = in2_link.exp.bias;
				}
				// An uncertain input makes the other operand's magnitude the measure of headroom:
				// expsize1 uses the second value when the first input is uncertain, and expsize2
				// uses the first value when the second is. With both inputs certain, expsize and
				// exp_max are 0, and the product keeps full size with exponent l_right + l_right2.
				if(in1_link.certain)
				{
					expsize1 = 0;
				}
				else
				{
					expsize1 = exp_value >= 0 ? exp_value : -exp_value;
				}
				if(in2_link.certain)
				{
					expsize2 = 0;
				}
				else
				{
					expsize2 = mant_value >= 0 ? mant_value : -mant_value;
				}
				long expsize;
				if(expsize1>expsize2)
				{
					expsize = expsize1;
				}
				else
				{
					expsize = expsize2;
				}
				if(expsize!=0)
				{
					exp_max = Uty.log2(expsize) - 1;
				}
				else
				{
					exp_max = 0;
				}
				// Clamped so that exp_max is never negative, which also covers magnitudes for
				// which log2 minus 1 falls below zero.
				if(exp_max<0)
				{
					exp_max = 0;
				}
				// exp_max is passed negated to ex_val on the second operand and then added to the
				// output exponent, so any change to the mantissa is balanced in the exponent.
				mant_value = Uty.mul_val(mant_value, Uty.ex_val(exp_value, -exp_max, top_module), top_module);
				certain_expsize_bias = l_right+l_right2+exp_max;

				bool certain_;
				if(in1_link.certain&&in2_link.certain)
				{
					certain_=true;
				}
				else
				{
					certain_ = false;
				}

				// Certain products carry the sum of the inputs' guaranteed bits; for example, 8
				// and 6 give 14.
				if(certain_)
				{
					out_link.guaranteed_bits = in1_link.guaranteed_bits+in2_link.guaranteed_bits;
				}
				if(top_func.outports[0].link == null)
				{
					top_func.outports[0].link = new Link("out", top_module);
				}
				// The product becomes a constant: a mantissa with range 0..0 and the computed
				// value as its bias. A zero exponent is stored as no exponent wire, which matches
				// the null-or-constant-zero tests used throughout these coders.
				out_link.man.set_prop(certain_, 0, 0, mant_value);
				if (certain_expsize_bias != 0L)
				{
					if (out_link.exp == null)
					{
						out_link.exp = new Wire(out_link.name + "_exp", top_module);
					}
					out_link.exp.set_prop(true, 0, 0, certain_expsize_bias);
				}
				else
				{
					out_link.exp = null;
				}
				top_func.done = true;
				top_func.outports[0].link.specified = true;
				return true;
			}
			// Second path: every side wire on both inputs is absent or a constant zero.
			if((in1_link.exp==null || in1_link.exp.width==0 && in1_link.exp.bias==0) &&
				(in1_link.of==null || in1_link.of.width==0 && in1_link.of.bias==0) &&
				(in1_link.uf==null || in1_link.uf.width==0 && in1_link.uf.bias==0) &&
				(in1_link.nan==null || in1_link.nan.width==0 && in1_link.nan.bias==0) &&
				(in2_link.exp==null || in2_link.exp.width==0 && in2_link.exp.bias==0) &&
				(in2_link.of==null || in2_link.of.width==0 && in2_link.of.bias==0) &&
				(in2_link.uf==null || in2_link.uf.width==0 && in2_link.uf.bias==0) &&
				(in2_link.nan == null || in2_link.nan.width == 0 && in2_link.nan.bias == 0))
			{
				// module.mul is used in place only when both inputs are certain, both mantissas
				// are wires of nonzero width, and use_logic_mul is off. Two plain integer wires
				// are the typical case.
				if(in1_link.certain && in2_link.certain&& !eiviron.use_logic_mul
					&&in1_link.man.width != 0 && in2_link.man.width != 0)
				{
					if(top_func.outports[0].link == null)
					{
						top_func.outports[0].link = new Link("out", top_module);
					}
					top_module.mul(top_func.outports[0].link, in1_link, in2_link, coder_ln);
					bool certain;
					if(in1_link.certain&&in2_link.certain)
					{
						certain = true;
					}
					else
					{
						certain = false;
					}
					if(certain)
					{
						top_func.outports[0].link.guaranteed_bits = in1_link.guaranteed_bits + in2_link.guaranteed_bits;
					}
					top_func.outports[0].link.certain = certain;
					if(certain)
					{
						top_func.outports[0].link.guaranteed_bits = in1_link.guaranteed_bits + in2_link.guaranteed_bits;
					}
					// A constant-zero exponent left behind by mul is reduced to null.
					if(top_func.outports[0].link.exp == null||
					   top_func.outports[0].link.exp.width==0&&top_func.outports[0].link.exp.bias==0)
					{
						top_func.outports[0].link.exp = null;
					}
					top_func.done = true;
					top_func.outports[0].link.specified = true;
					return true;
				}
			}
			// Child path for everything else, including live flags, uncertain inputs, and a
			// constant times a wire.
			work_module = new Module("_mul", top_module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			link1 = new Link("out", work_module);
			bool certain_out;
			if(link2.certain&&link3.certain)
			{
				certain_out = true;
			}
			else
			{
				certain_out = false;
			}
			work_module.mul(link1, link2, link3, coder_ln);
			if(link1.exp == null||
				(link1.exp.width==0&&link1.exp.bias==0))
			{
				link1.exp = null;
			}
			link1.certain = certain_out;
			if(certain_out)
			{
				// Each input's shortfall of guaranteed bits below its width carries into the
				// product. With input widths 8 and 6, each with 6 bits guaranteed, and a product
				// of width 14, the result is 14 + (6 - 8) + (6 - 6) = 12.
				link_shift = link2.guaranteed_bits - link2.man.width;
				link_shift2 = link3.guaranteed_bits - link3.man.width;
				link1.guaranteed_bits = link1.man.width + link_shift + link_shift2;
			}
			// mul_flags derives the product's side wires from both inputs, once the mantissa and
			// certainty are settled.
			work_module.mul_flags(link1, link2, link3);
			work_module.set_outlink(out_link, link1, list);
			top_func.done = true;
			out_link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Always multiplies inside a "_link_mul" child module through mul. There is no constant
		/// shortcut and no mul_flags step, and the output precision is not set here.
		/// </summary>
		public static bool link_mul_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module = null;
			Link in1_link = null;
			Link in2_link = null;
			Link out_link = null; ;
			int coder_ln;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			coder_ln = func.ln;
			work_module = new Module("_link_mul", module, list, eiviron, coder_errors, coder_ln);
			in1_link = work_module.make_inlink("in1",func.inports[0].link);
			in2_link = work_module.make_inlink("in2", func.inports[1].link);
			out_link = new Link("out", work_module);
			work_module.mul(out_link, in1_link, in2_link, coder_ln);
			work_module.set_outlink(func.outports[0].link, out_link, list);
			out_link.specified = true;
			func.done = true;
			func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Hands the single input to norm_us, which writes the output link; only done and specified
		/// are handled here.
		/// </summary>
		public static bool norm_us_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(top_func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = top_func.ln;
			in1_link = top_func.inports[0].link;
			out_link = top_func.outports[0].link;
			top_module.norm_us(out_link, in1_link, "");
			top_func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Division with two outputs: the first outport receives the quotient and the second the
		/// remainder. Both come from one div call in a "_div" child module. This set_outlink form
		/// is called without the list.
		/// </summary>
		public static bool div2_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link left_link = null;
			Link right_link = null;
			Link quote_link = null;
			Link rest_link = null;
			Link out1_link, out2_link, out3_link;

			if(!io_check(top_func, 2, 2, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = top_func.ln;
			left_link = top_func.inports[0].link;
			right_link = top_func.inports[1].link;
			quote_link = top_func.outports[0].link;
			rest_link = top_func.outports[1].link;
			work_module = new Module("_div", top_module, list, eiviron, coder_errors, coder_ln);
			out1_link = work_module.make_inlink("in1", left_link);
			out2_link = work_module.make_inlink("in2", right_link);
			out3_link = new Link("out", work_module);
			Link rest_link2 = new Link("res", work_module);
			// div fills both the quotient link and the remainder link res inside the child module.
			work_module.div(out3_link, rest_link2, out1_link, out2_link);
			work_module.set_outlink(quote_link, out3_link);
			work_module.set_outlink(rest_link, rest_link2);
			top_func.done = true;
			quote_link.specified = true;
			rest_link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Quotient-only division. It uses the same kind of child module as div2_coder but passes
		/// null where div2_coder passes the remainder link.
		/// </summary>
		public static bool div_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link left_link = null;
			Link right_link = null;
			Link out_link = null;
			Link link1, link2, link3;

			if(!io_check(top_func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = top_func.ln;
			left_link = top_func.inports[0].link;
			right_link = top_func.inports[1].link;
			out_link = top_func.outports[0].link;
			work_module = new Module("_div", top_module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", left_link);
			link3 = work_module.make_inlink("in2", right_link);
			link1 = new Link("out", work_module);
			work_module.div(link1, null, link2, link3);
			work_module.set_outlink(out_link, link1);
			top_func.done = true;
			out_link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Square root, computed by a digit-by-digit restoring loop in a "_sqrt" child module.
		/// First the mantissa is adjusted so that the exponent can be halved exactly. Each step
		/// then fixes one root bit from the top down. The result exponent is half the input
		/// exponent plus a fractional offset. A negative, underflowed or NaN input raises the NaN
		/// indication, and the output is always marked uncertain.
		/// </summary>
		public static bool sqrt_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link = null;
			Link out1_link = null;
			Wire tmp, arg_dig, res_dig;
			int exp_size, res_bits, neg_bits;
			ModWire mod2wire;
			string node_num;
			Wire d_wire, w_wire, sft_val, two_pow_si, pre_res_dig, squ_res_dig, cmp_tmp, neg1_wire, inc_wire;
			int exp_cnt;
			OrNodes nan_uf, nan_of;
			bool speed_mode;

			if(!io_check(top_func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = top_func.ln;
			in1_link = top_func.inports[0].link;
			out1_link = top_func.outports[0].link;
			work_module = new Module("_sqrt", top_module, list, eiviron, coder_errors, coder_ln);
			Link work_link1 = work_module.make_inlink("in1", in1_link);
			Link work_link2 = new Link("out", work_module);
			object[] args1 = {};
			arg_dig = new Wire(string.Format("x_in", args1), work_module);

			// Halving the exponent requires it to be even: m * 2^e with e odd is taken as (2m) *
			// 2^(e - 1). An absent or even constant exponent leaves the mantissa as it is; an odd
			// constant doubles it.
			if(work_link1.exp == null||
				work_link1.exp.width == 0 && work_link1.exp.bias % 2 == 0)
			{
				// x_in=work_link1.man
				work_module.let(arg_dig, work_module.mod_wire(work_module.simple(work_link1.man)));
			}
			else if(work_link1.exp.width==0&&work_link1.exp.bias%2!=0)
			{
				// x_in=work_link1.man*2
				work_module.let(arg_dig, work_module.mod_wire(work_module.simple(work_link1.man),1));
			}
			else
			{
				// With a variable exponent the choice is made in hardware: a one-bit view of the
				// exponent wire selects between 2m and m, the hardware counterpart of the parity
				// tests above.
				work_module.mpx(arg_dig, work_module.mod_wire(work_module.simple(work_link1.exp),1-work_module.simple(work_link1.exp).width, 0),
					work_module.mod_wire(work_module.simple(work_link1.man), 1), work_module.mod_wire(work_module.simple(work_link1.man), 0));
			}
			two_pow_si = null;
			tmp = arg_dig;
			res_dig = tmp;
			pre_res_dig = null;
			if(!work_link1.certain&&!eiviron.trans_max) // speed mode, this is used only mixed link.
			{
				speed_mode = true;
			}
			else
			{
				speed_mode = false;
			}
			// Number of bits to resolve: guaranteed_bits + 2 for a certain input, otherwise the
			// operand's full signed width. With guaranteed_bits 8, sqrt_width is 10, exp_size 11,
			// res_bits 11/2 - 1 = 4 and neg_bits 4 - 11 = -7. The loop then runs for i = 4 down to
			// -7, giving twelve root bits.
			int sqrt_width;
			if(work_link1.certain)
			{
				sqrt_width = work_link1.guaranteed_bits+2;
			}
			else
			{
				sqrt_width = tmp.swidth;
			}
			exp_size = sqrt_width+1;
			res_bits = (exp_size)/2-1;
			neg_bits = res_bits-exp_size;
			exp_cnt = Uty.log2(tmp.s_max);
			cmp_tmp = null;
			int iter_cnt = 0;
			// Step i tries to set root bit i. With root r so far, w = 4r + 1 is what setting the
			// bit adds to the square. For i >= 0, w is scaled by 4^i through a shift of 2i. For i
			// < 0, the remainder is scaled by 4 instead, so fractional steps move the remainder
			// rather than w.
			for(int i=res_bits;i>=neg_bits;i--)
			{
				// Speed mode runs a normalising chain alongside the root. When the tested top bit
				// of res_dig is clear, res_dig moves one position and the counter cnt is
				// incremented; otherwise both stay as they are. For a signed wire, the tested bit
				// is the exclusive-or of its top two bits. The final count later shifts the root
				// and enters the exponent.
				if(speed_mode)
				{
					d_wire = work_module.new_wire(string.Format("cnt_{0}", iter_cnt));
					squ_res_dig = work_module.new_wire(string.Format("sx_{0}", iter_cnt));
					if(res_dig.sd)
					{
						mod2wire = work_module.mod_wire(res_dig, 0, 2 - res_dig.width);
						mod2wire.set_redexor();
					}
					else
					{
						mod2wire = work_module.mod_wire(res_dig, 0, 1 - res_dig.width);
					}
					inc_wire = work_module.add(string.Format("inc_{0}", iter_cnt), work_module.mod_wire(pre_res_dig), work_module.mod_wire(1, true));
					work_module.mpx(d_wire, ModWire.dup(mod2wire), work_module.mod_wire(pre_res_dig), work_module.mod_wire(inc_wire));
					work_module.mpx(squ_res_dig, ModWire.dup(mod2wire), work_module.mod_wire(res_dig), work_module.mod_wire(res_dig, -1,1));
					pre_res_dig = d_wire;
					res_dig = squ_res_dig;
				}
				// Node names carry the bit index: p3 for i = 3 and m2 for i = -2.
				if(i<0)
				{
					string xxxx = string.Format("m{0}", (-i));
					node_num = xxxx;
				}
				else
				{
					string xxxx = string.Format("p{0}", (i));
					node_num = xxxx;
				}
				// Trace for x = 9 with res_bits 1, taking the root as 0 before the first step. At
				// i = 1, w = 1 and d = 9 - 4 = 5, which is kept, so the root becomes 1. At i = 0,
				// w = 5 and d = 5 - 5 = 0, also kept, so the root becomes 3, the square root of 9.
				w_wire = work_module.add("w_"+node_num, work_module.mod_wire(two_pow_si, 2), work_module.mod_wire(1, true));
				if(i>=0)
				{
					d_wire = work_module.sub("d_"+node_num, work_module.mod_wire(work_module.simple(tmp)), work_module.mod_wire(w_wire,  i * 2));
				}
				else
				{
					d_wire = work_module.sub("d_"+node_num, work_module.mod_wire(work_module.simple(tmp), 2), work_module.mod_wire(w_wire));
				}
				if(i>=0)
				{
					// Restoring step: when d is negative, as seen through its sign, the old
					// remainder is kept; otherwise d becomes the new remainder.
					cmp_tmp = work_module.mpx("x_"+node_num, work_module.mod_sgn(d_wire), work_module.mod_wire(tmp),work_module.mod_wire(work_module.simple(d_wire)));
					// The remainder's recorded range is capped at a power of two set by the step
					// index and exp_cnt, and its minimum is held no lower than 1 - maximum. This
					// narrows the wires that later steps build.
					if(Uty.exp2(i+1+exp_cnt/2)<cmp_tmp.maximum)
					{
						cmp_tmp.maximum = Uty.exp2(i+1+exp_cnt/2);
					}
					if(1-cmp_tmp.maximum>cmp_tmp.minimum)
					{
						cmp_tmp.minimum = 1-cmp_tmp.maximum;
					}
				}
				else if(i!=neg_bits)
				{
					// Built for every fractional step except the last one, i == neg_bits, because
					// no later step reads that remainder. The kept value here is the remainder
					// times 4, matching the scaling of d.
					cmp_tmp = work_module.mpx("x_"+node_num, work_module.mod_sgn(d_wire), work_module.mod_wire(tmp, 2),work_module.mod_wire(work_module.simple(d_wire)));
					if(Uty.exp2(-i+1+exp_cnt/2 + exp_cnt%2)<cmp_tmp.maximum)
					{
						cmp_tmp.maximum = Uty.exp2(-i+1+exp_cnt/2+exp_cnt%2);
					}
					if(1-cmp_tmp.maximum>cmp_tmp.minimum)
					{
						cmp_tmp.minimum = 1-cmp_tmp.maximum;
					}
				}
				// The root grows by one bit: it becomes 2r + 1 when d was not negative and 2r when
				// it was.
				sft_val = work_module.add("y_"+node_num, work_module.mod_wire(two_pow_si, 1), work_module.mod_wire(1, true));
				squ_res_dig = work_module.new_wire("z_"+node_num);
				work_module.mpx(squ_res_dig, work_module.mod_sgn(d_wire), work_module.mod_wire(two_pow_si, 1), work_module.mod_wire(sft_val));
				tmp = cmp_tmp;
				two_pow_si = squ_res_dig;
				iter_cnt++;
			}
			// Speed mode shifts the root right by the normalising count plus 1 and adds the count
			// into the exponent, undoing the normalisation.
			if(speed_mode)
			{
				Wire cntp1 = work_module.add("cntp1", work_module.mod_wire(pre_res_dig), work_module.mod_wire(1, true));
				work_module.shr(work_link2.man, two_pow_si, cntp1, "");
				work_link2.exp = new Wire(work_link2.name + "_exp", work_module);
				if(work_link1.exp!=null)
				{
					if(work_link1.exp.width!=0)
					{
						if(work_module.simple(work_link1.exp).width==1)
						{
							work_link2.exp.set_prop(work_link1.exp.certain, 0, 0, 0);
						}
						else
						{
							work_module.add(work_link2.exp, work_module.mod_wire(work_module.simple(work_link1.exp), -1), work_module.mod_wire(pre_res_dig));
						}
					}
					else
					{
						long calc;
						if(work_link1.exp.bias>=0)
						{
							calc = work_link1.exp.bias;
						}
						else
						{
							calc = -work_link1.exp.bias;
						}
						// For a constant exponent e, (e - |e| % 2) / 2 is half of e rounded down,
						// matching the doubled mantissa used for odd e. The count in pre_res_dig
						// is added on top.
						int pre_res_dig_int = (int)((work_link1.exp.bias-(calc % 2))/2);
						work_module.add(work_link2.exp, work_module.mod_wire(pre_res_dig), work_module.mod_wire(pre_res_dig_int, true));
					}
				}
				else
				{
					work_module.let(work_link2.exp, work_module.mod_wire(pre_res_dig));
				}
				// neg_bits + 1 accounts for the fractional root bits; with neg_bits -7 the
				// exponent drops by 6.
				work_link2.exp.bias += neg_bits + 1;
			}
			else
			{
				// The -1 view drops the lowest root bit. The neg_bits + 1 added to the exponent
				// below gives the remaining lowest bit the weight 2^(neg_bits + 1).
				work_module.let(work_link2.man, work_module.mod_wire(two_pow_si, -1));
				work_link2.exp = new Wire(work_link2.name+"_exp", work_module);
				if(work_link1.exp!=null)
				{
					if(work_link1.exp.width!=0)
					{
						if(work_module.simple(work_link1.exp).width==1)
						{
							// A one-bit exponent carries only the parity, which is already folded
							// into the mantissa, so the halved exponent is the constant 0.
							work_link2.exp.set_prop(true, 0, 0, 0);
						}
						else
						{
							work_module.let(work_link2.exp, work_module.mod_wire(work_module.simple(work_link1.exp), -1));
						}
					}
					else
					{
						long calc;
						if(work_link1.exp.bias>=0)
						{
							calc = work_link1.exp.bias ;
						}
						else
						{
							calc = -work_link1.exp.bias;
						}
						// (e - |e| % 2) / 2 rounds the halved exponent down: e = 7 gives 3 and e =
						// -7 gives -4, since m * 2^-7 equals (2m) * 2^-8.
						work_link2.exp.set_prop(0, 0, (work_link1.exp.bias - (calc % 2))/ 2 );
					}
				}
				work_link2.exp.bias += neg_bits + 1;
			}

			// A negative input mantissa, an input underflow and an input NaN all make the root
			// undefined. They are ORed into the NaN wire in NaN-wire mode, or into the output's uf
			// in flag mode.
			nan_of = new OrNodes();
			nan_uf = new OrNodes();
			nan_uf.Add(work_link1.uf);
			nan_uf.Add(work_link1.nan);
			neg1_wire = new Wire("neg1", work_module);
			work_module.let(neg1_wire, work_module.mod_sgn(work_link1.man));
			nan_uf.Add(neg1_wire);
			if(eiviron.nan_wire)
			{
				/* [NaN wire mode] start */
				work_link2.nan = work_module.new_wire(work_link2.name+"_nan", true, 0, 1, 0);
				work_module.ors(work_link2.nan, nan_uf);
				work_link2.uf = null;
				/* [NaN wire mode] end */
			}
			else
			{
				/* [Flag mode] start */
				work_link2.uf = work_module.new_wire(work_link2.name+"_uf", true, 0, 1, 0);
				work_module.ors(work_link2.uf, nan_uf);
				/* [Flag mode] end */
			}

			// Of
			nan_of.Add(work_link1.of);
			// The output's of covers the input's of plus the output's uf. In flag mode an
			// undefined root therefore raises both flags, the same NaN pairing that mull_coder and
			// not_coder use. In NaN-wire mode uf is already null at this point.
			nan_of.Add(work_link2.uf);
			work_link2.of = work_module.new_wire(work_link2.name+"_of", true, 0, 1, 0);
			work_module.ors(work_link2.of, nan_of);

			// The output is always marked uncertain, whatever the input's certainty.
			work_link2.certain = false;
			work_module.set_outlink(top_func.outports[0].link, work_link2, list);
			top_func.done = true;
			top_func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Delegates to Module.sqrt, passing the second input's mantissa bias, cast to int, as a
		/// constant parameter. The output is marked uncertain.
		/// </summary>
		public static bool sqrt2_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			if(!io_check(top_func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = top_func.ln;
			top_module.sqrt(top_func.outports[0].link, top_func.inports[0].link, (int)(top_func.inports[1].link.man.bias), coder_ln);
			top_func.outports[0].link.certain = false;
			top_func.done = true;
			top_func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Uses the same three paths as mul_coder, calling mull instead of mul. The child-module
		/// path spells out the flag logic here. ov1 and ov2 mark an input beyond either limit, z1
		/// and z2 mark a certain input that is exactly zero, and n1/p1 and n2/p2 give an input's
		/// sign while it is in range. NaN covers zero times an out-of-range value, as well as NaN
		/// inputs.
		/// </summary>
		public static bool mull_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link link1, link2;
			Link in1_link = null;
			Link in2_link = null;
			Link out_link = null; ;
			Link link3;
			Wire of_wire, nan_wire, of1_wire, of2_wire, nan1_tmp, nan2_tmp, uf_tmp, nan_tmp, of_tmp, uf_tmp2, zero_flag, nan_flag;
			OrNodes nan_uf, nan_of, nan_uf3;
			int exp_max, coder_ln;
			work_module = null;
			link1 = null;
			link2 = null;
			link3 = null;

			if(!io_check(top_func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			coder_ln = top_func.ln;
			in1_link = top_func.inports[0].link;
			in2_link = top_func.inports[1].link;
			out_link = top_func.outports[0].link;

			// Pure constant path, as in mul_coder, except that guaranteed_bits is summed whether
			// or not both inputs are certain.
			if((in1_link.man.width==0 && (in1_link.exp==null || in1_link.exp.width==0)
				&& in1_link.of == null && in1_link.uf == null && in1_link.nan == null
				&& in2_link.man.width==0 && (in2_link.exp==null || in2_link.exp.width==0)
				&& in2_link.of == null && in2_link.uf == null && in2_link.nan == null))
			{ // in this case, multiple as pure number
				long l_right;
				long mant_value = in1_link.man.bias;
				long exp_value = in2_link.man.bias;
				if(in1_link.exp==null)
				{
					l_right = 0;
				}
				else
				{
					l_right = in1_link.exp.bias;
				}
				long l_right2;
				if(in2_link.exp==null)
				{
					l_right2 = 0;
				}
				else
				{
					l_right2 = in2_link.exp.bias;
				}
				long expsize1, expsize2;
				if(in1_link.certain)
				{
					expsize1 = 0;
				}
				else
				{
					expsize1 = exp_value >= 0 ? exp_value : -exp_value;
				}
				if(in2_link.certain)
				{
					expsize2 = 0;
				}
				else
				{
					expsize2 = mant_value >= 0 ? mant_value : -mant_value;
				}
				long expsize;
				if(expsize1 > expsize2)
				{
					expsize = expsize1;
				}
				else
				{
					expsize = expsize2;
				}
				if(expsize != 0)
				{
					exp_max = Uty.log2(expsize) - 1;
				}
				else
				{
					exp_max = 0;
				}
				if(exp_max < 0)
				{
					exp_max = 0;
				}
				mant_value = Uty.mul_val(mant_value, Uty.ex_val(exp_value, -exp_max, top_module), top_module);
				long certain_expsize_bias = l_right+l_right2+exp_max;
				bool certain_;
				if(in1_link.certain&&in2_link.certain)
				{
					certain_ = true;
				}
				else
				{
					certain_ = false;
				}
				if(top_func.outports[0].link == null)
				{
					top_func.outports[0].link = new Link("out", top_module);
				}
				out_link.man.set_prop(certain_, 0, 0, mant_value);
				out_link.guaranteed_bits = in1_link.guaranteed_bits + in2_link.guaranteed_bits;
				if (certain_expsize_bias != 0L)
				{
					if (out_link.exp == null)
					{
						out_link.exp = new Wire(out_link.name + "_exp", top_module);
					}
					out_link.exp.set_prop(true, 0, 0, certain_expsize_bias);
				}
				else
				{
					out_link.exp = null;
				}
				top_func.done = true;
				top_func.outports[0].link.specified = true;
				return true;
			}
			if((in1_link.exp==null || in1_link.exp.width==0 && in1_link.exp.bias==0) &&
				(in1_link.of==null || in1_link.of.width==0 && in1_link.of.bias==0) &&
				(in1_link.uf==null || in1_link.uf.width==0 && in1_link.uf.bias==0) &&
				(in1_link.nan==null || in1_link.nan.width==0 && in1_link.nan.bias==0) &&
				(in2_link.exp==null || in2_link.exp.width==0 && in2_link.exp.bias==0) &&
				(in2_link.of==null || in2_link.of.width==0 && in2_link.of.bias==0) &&
				(in2_link.uf==null || in2_link.uf.width==0 && in2_link.uf.bias==0) &&
				(in2_link.nan == null || in2_link.nan.width == 0 && in2_link.nan.bias == 0))
			{
				// In-module path as in mul_coder. Here no precision or exponent cleanup follows
				// the mull call.
				if(in1_link.certain && in2_link.certain && !eiviron.use_logic_mul
					&&in1_link.man.width != 0 && in2_link.man.width != 0)
				{
					if(top_func.outports[0].link == null)
					{
						top_func.outports[0].link = new Link("out", top_module);
					}
					top_module.mull(top_func.outports[0].link, in1_link, in2_link, coder_ln);
					top_func.done = true;
					top_func.outports[0].link.specified = true;
					return true;
				}
			}
			work_module = new Module("_mull", top_module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			link1 = new Link("out", work_module);
			bool certain;
			if(link2.certain&&link3.certain)
			{
				certain = true;
			}
			else
			{
				certain =false;
			}
			// Certainty is decided before mull and then assigned to the product, with guaranteed
			// bits derived from each input's shortfall as in mul_coder.
			work_module.mull(link1, link2, link3, coder_ln);
			link1.certain = certain;
			if(link1.certain)
			{
				int link_shift = link2.guaranteed_bits - link2.man.width;
				int link_shift2 = link3.guaranteed_bits - link3.man.width;
				link1.guaranteed_bits = link1.man.width + link_shift + link_shift2;
			}
			// Each and_flag or or_flag combines two operands, and the boolean after each operand
			// marks it as inverted. ov1 is in1.of OR in1.uf; in NaN-wire mode, ab1 also takes
			// in1's NaN.
			of1_wire = work_module.or_flag("ov1", work_module.mod_true(link2.of), false, work_module.mod_true(link2.uf), false);
			if(eiviron.nan_wire)
			{
				nan1_tmp = work_module.or_flag("ab1", work_module.mod_true(of1_wire), false, work_module.mod_true(link2.nan), false);
			}
			else
			{
				nan1_tmp = of1_wire;
			}
			nan_wire = nan1_tmp;
			// For a certain input, z1 means an exact zero: a false mantissa and no abnormal flag.
			// For an uncertain input the same test, e1, is kept apart from zero_flag and only
			// pairs with the other input's limits to form NaN.
			if(link2.certain)
			{
				of_tmp = work_module.and_flag("z1", work_module.mod_true(link2.man), true, work_module.mod_true(nan_wire), true);
				uf_tmp = null;
			}
			else
			{
				of_tmp = null;
				uf_tmp = work_module.and_flag("e1", work_module.mod_true(link2.man), true, work_module.mod_true(of1_wire), true);
			}
			of2_wire = work_module.or_flag("ov2", work_module.mod_true(link3.of), false, work_module.mod_true(link3.uf), false);
			if(eiviron.nan_wire)
			{
				nan2_tmp = work_module.or_flag("ab2", work_module.mod_true(of2_wire), false, work_module.mod_true(link3.nan), false);
			}
			else
			{
				nan2_tmp = of2_wire;
			}
			of_wire = nan2_tmp;
			if(link3.certain)
			{
				nan_tmp = work_module.and_flag("z2", work_module.mod_true(link3.man), true, work_module.mod_true(of_wire), true);
				uf_tmp2 = null;
			}
			else
			{
				nan_tmp = null;
				uf_tmp2 = work_module.and_flag("e2", work_module.mod_true(link3.man), true, work_module.mod_true(of2_wire), true);
			}
			// zero_flag is true when either certain input is exactly zero. It is handed to all
			// three collectors through Sub before any term is added.
			zero_flag = work_module.or_flag("z12", work_module.mod_true(of_tmp), false, work_module.mod_true(nan_tmp), false);
			Wire ov1m, ov2m, nv1m, nv2m;
			// n1 and p1 give in1's sign while in1 is within range: n1 means negative without of,
			// p1 means non-negative without uf. They are built only when in2 has a limit flag to
			// pair with.
			if(link3.of!=null||link3.uf!=null)
			{
				ov1m = work_module.and_flag("n1", work_module.mod_sgn(link2.man), false, work_module.mod_true(link2.of), true);
				nv1m = work_module.and_flag("p1", work_module.mod_sgn(link2.man), true, work_module.mod_true(link2.uf), true);
			}
			else
			{
				nv1m = null;
				ov1m = nv1m;
			}
			if(link2.of!=null||link2.uf!=null)
			{
				ov2m = work_module.and_flag("n2", work_module.mod_sgn(link3.man), false, work_module.mod_true(link3.of), true);
				nv2m = work_module.and_flag("p2", work_module.mod_sgn(link3.man), true, work_module.mod_true(link3.uf), true);
			}
			else
			{
				nv2m = null;
				ov2m = nv2m;
			}
			Wire nan_in1, nan_in2;
			// In flag mode a NaN input is marked by of and uf both being set, so nan1 and nan2 are
			// rebuilt from that pair.
			if(eiviron.nan_wire)
			{
				nan_in1 = link2.nan;
				nan_in2 = link3.nan;
			}
			else
			{
				nan_in1 = work_module.and_flag("nan1", work_module.mod_true(link2.of), false, work_module.mod_true(link2.uf), false);
				nan_in2 = work_module.and_flag("nan2", work_module.mod_true(link3.of), false, work_module.mod_true(link3.uf), false);
			}
			nan_of = new OrNodes();
			nan_uf = new OrNodes();
			nan_uf3 = new OrNodes();
			nan_of.Sub(zero_flag);
			nan_uf.Sub(zero_flag);
			nan_uf3.Sub(zero_flag);
			// NaN terms: a limit on one input times a zero on an uncertain other input, plus the
			// NaN of either input.
			nan_uf3.Add(link2.of, uf_tmp2);
			nan_uf3.Add(link2.uf, uf_tmp2);
			nan_uf3.Add(link3.of, uf_tmp);
			nan_uf3.Add(link3.uf, uf_tmp);
			nan_uf3.Add(nan_in1);
			nan_uf3.Add(nan_in2);
			if(eiviron.nan_wire)
			{
				// In NaN-wire mode the NaN collector drives the output's own nan wire. In flag
				// mode it becomes nan_flag, which is ORed into both of and uf below.
				link1.nan = work_module.ors(link1.name+"_nan", nan_uf3);
				nan_flag = null;
			}
			else
			{
				nan_flag = work_module.ors("nan", nan_uf3);
			}
			// Overflow terms follow the sign rule: in1 beyond the top times a non-negative in2,
			// in1 beyond the bottom times a negative in2, the same two cases with the inputs
			// swapped, and both inputs beyond the same limit.
			nan_of.Add(link2.of, nv2m);
			nan_of.Add(link2.uf, ov2m);
			nan_of.Add(nv1m, link3.of);
			nan_of.Add(ov1m, link3.uf);
			nan_of.Add(link2.of, link3.of);
			nan_of.Add(link2.uf, link3.uf);
			nan_of.Add(nan_flag);
			// Set Of
			link1.of = work_module.ors(link1.name+"_of", nan_of);
			// Underflow terms mirror those for overflow: opposite signs or opposite limits give a
			// result beyond the bottom, for example in1 beyond the top times a negative in2.
			nan_uf.Add(link2.uf, nv2m);
			nan_uf.Add(link2.of, ov2m);
			nan_uf.Add(ov1m, link3.of);
			nan_uf.Add(nv1m, link3.uf);
			nan_uf.Add(link2.uf, link3.of);
			nan_uf.Add(link2.of, link3.uf);
			nan_uf.Add(nan_flag);
			// Set Uf
			link1.uf = work_module.ors(link1.name+"_uf", nan_uf);

		    // Side wires that came out null or constant zero are dropped, so downstream null tests
		    // see them as absent.
		    if(link1.exp == null||
		    	link1.exp.width == 0 && link1.exp.bias == 0)
			{
				link1.exp = null;
			}
			if(link1.of == null||
			   link1.of.width==0&&link1.of.bias==0)
			{
				link1.of = null;
			}
			if(link1.uf==null||
			   link1.uf.width==0&&link1.uf.bias==0)
			{
				link1.uf = null;
			}
			if(link1.nan==null||
			   link1.nan.width==0&&link1.nan.bias==0)
			{
				link1.nan = null;
			}
			work_module.set_outlink(out_link, link1, list);
			top_func.done = true;
			out_link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Marks a value as certain. Each part is assigned to a new wire named after out_link, and
		/// guaranteed_bits becomes the mantissa's full signed width, so every bit counts as exact.
		/// </summary>
		public static bool toctn_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			
			out_link.man = module.let(out_link.name, module.mod_wire(in1_link.man));
			out_link.exp = module.let(out_link.name+"_exp", module.mod_wire(in1_link.exp));
			out_link.of = module.let(out_link.name+"_of", module.mod_wire(in1_link.of));
			out_link.uf = module.let(out_link.name+"_uf", module.mod_wire(in1_link.uf));
			out_link.nan = module.let(out_link.name+"_nan", module.mod_wire(in1_link.nan));
			out_link.certain = true;
			out_link.guaranteed_bits = out_link.man.swidth;
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Counterpart of toctn_coder: the same part-by-part copies, but the output is marked
		/// uncertain with error_ratio 1.0.
		/// </summary>
		public static bool tounc_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			
			out_link.man = module.let(out_link.name, module.mod_wire(in1_link.man));
			out_link.exp = module.let(out_link.name+"_exp", module.mod_wire(in1_link.exp));
			out_link.of = module.let(out_link.name+"_of", module.mod_wire(in1_link.of));
			out_link.uf = module.let(out_link.name+"_uf", module.mod_wire(in1_link.uf));
			out_link.nan = module.let(out_link.name+"_nan", module.mod_wire(in1_link.nan));
			out_link.certain = false;
			out_link.error_ratio = 1.0;
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Integer conversion. The output never has an exponent, keeps only the flags the input
		/// has, and counts as certain at its full width.
		/// </summary>
		public static bool toint_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			if (in1_link.exp != null)
			{
				// make_shift moves the mantissa by the exponent, so the exponent's scale ends up
				// in the mantissa itself.
				module.make_shift(out_link.man, module.simple(in1_link.man), module.simple(in1_link.exp), false);
			}
			else
			{
				module.let(out_link.man, module.mod_wire(in1_link.man));
			}
			out_link.exp = null;
			out_link.of = in1_link.of != null ? module.let(out_link.name + "_of", module.mod_wire(in1_link.of)) : null;
			out_link.uf = in1_link.uf != null ? module.let(out_link.name + "_uf", module.mod_wire(in1_link.uf)) : null;
			out_link.nan = in1_link.nan != null ? module.let(out_link.name + "_nan", module.mod_wire(in1_link.nan)) : null;
			out_link.certain = true;
			out_link.guaranteed_bits = out_link.man.swidth;
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Select: the inputs are the condition, the then-value and the else-value. mpx picks the
		/// second input when the condition is true. A NaN condition can poison the result, and the
		/// code below decides when that needs separate wiring.
		/// </summary>
		public static bool if_coder(Module top_module, Func top_func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link, in2_link, in3_link, com1_link, com2_link, com3_link, out3_link;
			Link out_link = null;
			Wire tmp;

			if(!io_check(top_func, 3, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = top_func.ln;
			in1_link = top_func.inports[0].link;
			in2_link = top_func.inports[1].link;
			in3_link = top_func.inports[2].link;
			out3_link = top_func.outports[0].link;
			// When the condition can never be NaN, or the NaN policy is not propagation, a single
			// mpx over whole links in the parent module is enough.
			if (top_module.never_nan(in1_link) || eiviron.nan_result != Eiviron.NAN_PROPA)
			{
				// mpx only
				top_module.mpx(out3_link, top_module.mod_true(top_module.is_true(in1_link)), in2_link, in3_link);
				out3_link.specified = true;
				top_func.done = true;
				return true;
			}
			// Otherwise a "_if" child module selects each part separately, so that the condition's
			// NaN can be merged into the output flags.
			work_module = new Module("_if", top_module, list, eiviron, coder_errors, coder_ln);
			com1_link = work_module.make_inlink("cond", in1_link);
			com2_link = work_module.make_inlink("in1", in2_link);
			com3_link = work_module.make_inlink("in2", in3_link);
			out_link = new Link("out", work_module);
			work_module.mpx(out_link.man, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.man), work_module.mod_wire(com3_link.man));
			if(com2_link.exp!=null||com3_link.exp!=null)
			{
				out_link.exp = new Wire(out_link.name+"_exp", work_module);
				work_module.mpx(out_link.exp, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.exp), work_module.mod_wire(com3_link.exp));
			}
			// In NaN-wire mode the output NaN is the condition's NaN ORed with the selected
			// input's NaN. of and uf are selected only when some input has them.
			if (eiviron.nan_wire)
			{
				out_link.nan = new Wire(out_link.name + "_nan", work_module);
				if(com2_link.nan!=null||com3_link.nan!=null)
				{
					tmp = new Wire("nan_in", work_module);
					work_module.mpx(tmp, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.nan), work_module.mod_wire(com3_link.nan));
					work_module.or(out_link.nan, work_module.is_nan(com1_link), tmp);
				}
				else
				{
					work_module.mpx(out_link.nan, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.nan), work_module.mod_wire(com3_link.nan));
				}
				if (com2_link.of != null || com3_link.of != null)
				{
					out_link.of = new Wire(out_link.name + "_of", work_module);
					work_module.mpx(out_link.of, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.of), work_module.mod_wire(com3_link.of));
				}
				if (com2_link.uf != null || com3_link.uf != null)
				{
					out_link.uf = new Wire(out_link.name + "_uf", work_module);
					work_module.mpx(out_link.uf, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.uf), work_module.mod_wire(com3_link.uf));
				}
			}
			else
			{
				// Flag mode marks NaN with both of and uf. Each is the condition's NaN ORed with
				// the selected input's flag, or the condition's NaN alone, so both wires always
				// exist here.
				out_link.of = new Wire(out_link.name + "_of", work_module);
				out_link.uf = new Wire(out_link.name + "_uf", work_module);
				Wire tmp_of, tmp_uf;
				if (com2_link.of != null || com3_link.of != null)
				{
					tmp_of = new Wire("of_in", work_module);
					work_module.mpx(tmp_of, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.of), work_module.mod_wire(com3_link.of));
					work_module.or(out_link.of, work_module.is_nan(com1_link), tmp_of);
				}
				else
				{
					work_module.let(out_link.of, work_module.mod_wire(work_module.is_nan(com1_link)));
				}
				if (com2_link.uf != null || com3_link.uf != null)
				{
					tmp_uf = new Wire("uf_in", work_module);
					work_module.mpx(tmp_uf, work_module.mod_true(work_module.is_true(com1_link)), work_module.mod_wire(com2_link.uf), work_module.mod_wire(com3_link.uf));
					work_module.or(out_link.uf, work_module.is_nan(com1_link), tmp_uf);
				}
				else
				{
					work_module.let(out_link.uf, work_module.mod_wire(work_module.is_nan(com1_link)));
				}
			}
			work_module.set_outlink(out3_link, out_link, list);
			work_module.finish();
			out3_link.specified = true;
			top_func.done = true;
			return true;
		}

		/// <summary>
		/// Exposes a link's NaN test as a value: the output mantissa is is_nan of the input, and
		/// exp, of and uf are cleared. It checks done and the input by hand instead of calling
		/// io_check, so no errors are recorded for missing ports.
		/// </summary>
		public static bool nan_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out1_link;
			Link in1_link = null;

			if(func.done)
			{
				return false;
			}
			in1_link = func.inports[0].link;
			if(!in1_link.specified)
			{
				return false;
			}
			out1_link = func.outports[0].link;
			if(module.is_nan(in1_link)!=null)
			{
				out1_link.man.copy(module.is_nan(in1_link));
				// A zero-width NaN test is a constant that the copied properties describe
				// completely, so a let is emitted only for a real wire.
				if(module.is_nan(in1_link).width!=0)
				{
					module.let(out1_link.man, module.mod_wire(module.is_nan(in1_link)));
				}
			}
			else
			{
				out1_link.man.clear();
			}
			out1_link.exp = null;
			out1_link.of = null;
			out1_link.uf = null;
			out1_link.certain = true;
			func.done = true;
			out1_link.specified = true;
			return true;
		}

		/// <summary>
		/// Logical AND on the truth values from true_over. Inputs that can never be NaN get a plain
		/// and in the given module, with all side wires cleared. Otherwise a "_and" child module
		/// applies the NaN policy chosen by eiviron.nan_result.
		/// </summary>
		public static bool and_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link = null, in2_link = null;
			Wire in1_true, in2_true;
			Link out_link = null;
			Link out1_link;
			Link in1, in2;
			Wire in1_true_w, in2_true_w, nan1_true_w, nan2_true_w, wire1, wire2;
			int nan_result;

			if (!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			out_link = func.outports[0].link;
			if (module.never_nan(in1_link) && module.never_nan(in2_link))
			{
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.nan = null;
				in1_true = module.true_over(in1_link);
				in2_true = module.true_over(in2_link);
				module.and(out_link.man, in1_true, in2_true);
				out_link.specified = true;
				func.done = true;
				return true;
			}
			work_module = new Module("_and", module, list, eiviron, coder_errors, coder_ln);
			in1 = work_module.make_inlink("in1",in1_link);
			in2 = work_module.make_inlink("in2",in2_link);
			out1_link = new Link("out", work_module);

			in1_true_w = work_module.true_over(in1);
			in2_true_w = work_module.true_over(in2);
			nan1_true_w = work_module.is_nan(in1);
			nan2_true_w = work_module.is_nan(in2);
			nan_result = eiviron.nan_result;
			switch (nan_result)
			{
				// Propagate: the result is NaN only when the other operand is true, because false
				// AND anything is false. A true in1 with a NaN in2 gives NaN; a false in1 with a
				// NaN in2 gives false.
				case Eiviron.NAN_PROPA:
					out1_link.nan = new Wire(out1_link.name + "_nan", work_module);
					work_module.and(out1_link.man, in1_true_w, in2_true_w);
					wire1 = work_module.and("w_1", in1_true_w, nan2_true_w);
					wire2 = work_module.and("w_2", in2_true_w, nan1_true_w);
					work_module.or(out1_link.nan, wire1, wire2);
					break;
				// Positive policy: a NaN operand is read as true.
				case Eiviron.NAN_POSI:
					wire1 = work_module.or("w_1", in1_true_w, nan1_true_w);
					wire2 = work_module.or("w_2", in2_true_w, nan2_true_w);
					work_module.and(out1_link.man, wire1, wire2);
					break;
				// Flag policy: a NaN operand is read as false.
				case Eiviron.NAN_FLAG:
					wire1 = work_module.and_not("w_1", in1_true_w, nan1_true_w);
					wire2 = work_module.and_not("w_2", in2_true_w, nan2_true_w);
					work_module.and(out1_link.man, wire1, wire2);
					break;
			}
			work_module.set_outlink(out_link, out1_link, list);
			out_link.specified = true;
			func.done = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Logical OR, with the same structure and NaN policies as and_coder.
		/// </summary>
		public static bool or_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link = null, in2_link = null;
			Wire in1_true, in2_true;
			Link out_link = null;
			Link out1_link;
			Link in1, in2;
			Wire in1_true_w, in2_true_w, nan1_true_w, nan2_true_w, wire1, wire2;
			int nan_result;

			if (!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			out_link = func.outports[0].link;
			if (module.never_nan(in1_link) && module.never_nan(in2_link))
			{
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.nan = null;
				in1_true = module.true_over(in1_link);
				in2_true = module.true_over(in2_link);
				module.or(out_link.man, in1_true, in2_true);
				out_link.specified = true;
				func.done = true;
				return true;
			}
			work_module = new Module("_or", module, list, eiviron, coder_errors, coder_ln);
			in1 = work_module.make_inlink("in1",in1_link);
			in2 = work_module.make_inlink("in2",in2_link);
			out1_link = new Link("out", work_module);

			in1_true_w = work_module.true_over(in1);
			in2_true_w = work_module.true_over(in2);
			nan1_true_w = work_module.is_nan(in1);
			nan2_true_w = work_module.is_nan(in2);
			nan_result = eiviron.nan_result;
			switch (nan_result)
			{
				// Propagate: the result is NaN unless the other operand is true, because true OR
				// anything is true. A NaN in1 with a false in2 gives NaN.
				case Eiviron.NAN_PROPA:
					out1_link.nan = new Wire(out1_link.name + "_nan", work_module);
					work_module.or(out1_link.man, in1_true_w, in2_true_w);
					wire1 = work_module.and_not("w_1", nan1_true_w, in2_true_w);
					wire2 = work_module.and_not("w_2", nan2_true_w, in1_true_w);
					work_module.or(out1_link.nan, wire1, wire2);
					break;
				// Positive policy: a NaN operand is read as true, so any NaN makes the OR true.
				case Eiviron.NAN_POSI:
					wire1 = work_module.or("w_1", in1_true_w, nan1_true_w);
					wire2 = work_module.or("w_2", in2_true_w, nan2_true_w);
					work_module.or(out1_link.man, wire1, wire2);
					break;
				// Flag policy: a NaN operand is read as false before the OR.
				case Eiviron.NAN_FLAG:
					wire1 = work_module.and_not("w_1", in1_true_w, nan1_true_w);
					wire2 = work_module.and_not("w_2", in2_true_w, nan2_true_w);
					work_module.or(out1_link.man, wire1, wire2);
					break;
			}
			work_module.set_outlink(out_link, out1_link, list);
			out_link.specified = true;
			func.done = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Exclusive OR, structured like and_coder and or_coder.
		/// </summary>
		public static bool exor_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link = null, in2_link = null;
			Wire in1_true, in2_true;
			Link out_link = null;
			Link out1_link;
			Link in1, in2;
			Wire in1_true_w, in2_true_w, nan1_true_w, nan2_true_w, wire1, wire2;
			int nan_result;

			if (!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			out_link = func.outports[0].link;
			
			if (module.never_nan(in1_link) && module.never_nan(in2_link))
			{
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.nan = null;
				in1_true = module.true_over(in1_link);
				in2_true = module.true_over(in2_link);
				module.exor(out_link.man, in1_true, in2_true);
				out_link.specified = true;
				func.done = true;
				return true;
			}
			work_module = new Module("_or", module, list, eiviron, coder_errors, coder_ln);
			in1 = work_module.make_inlink("in1",in1_link);
			in2 = work_module.make_inlink("in2",in2_link);
			out1_link = new Link("out", work_module);

			in1_true_w = work_module.true_over(in1);
			in2_true_w = work_module.true_over(in2);
			nan1_true_w = work_module.is_nan(in1);
			nan2_true_w = work_module.is_nan(in2);
			nan_result = eiviron.nan_result;
			switch (nan_result)
			{
				// Propagate: no value of the other operand can decide an exclusive OR, so a NaN on
				// either input makes the result NaN.
				case Eiviron.NAN_PROPA:
					out1_link.nan = new Wire(out1_link.name + "_nan", work_module);
					work_module.exor(out1_link.man, in1_true_w, in2_true_w);
					work_module.or(out1_link.nan, nan1_true_w, nan2_true_w);
					break;
				// Positive policy: any NaN forces the result to true.
				case Eiviron.NAN_POSI:
					wire1 = work_module.exor("w_1", in1_true_w, in2_true_w);
					wire2 = work_module.or("w_2", nan1_true_w, nan2_true_w);
					work_module.or(out1_link.man, wire1, wire2);
					break;
				// Flag policy: any NaN forces the result to false.
				case Eiviron.NAN_FLAG:
					wire1 = work_module.exor("w_1", in1_true_w, in2_true_w);
					wire2 = work_module.or("w_2", nan1_true_w, nan2_true_w);
					work_module.and_not(out1_link.man, wire1, wire2);
					break;
			}
			work_module.set_outlink(out_link, out1_link, list);
			out_link.specified = true;
			func.done = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Logical NOT via is_false. The input's NaN is carried whatever nan_result is: as a NaN
		/// wire, or as of and uf both set in flag mode.
		/// </summary>
		public static bool not_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			module.let(out_link.man, module.mod_wire(module.is_false(in1_link)));
			if (eiviron.nan_wire)
			{
				// NaN is propagated
				out_link.nan = new Wire(out_link.name+"_nan", module);
				module.let(out_link.nan, module.mod_wire(module.is_nan(in1_link)));
			}
			else
			{
				// NaN is flaged
				out_link.of = new Wire(out_link.name+"_of", module);
				module.let(out_link.of, module.mod_wire(module.is_nan(in1_link)));
				out_link.uf = new Wire(out_link.name + "_uf", module);
				module.let(out_link.uf, module.mod_wire(module.is_nan(in1_link)));
			}
			// Side wires that ended up null or constant zero are dropped; this happens, for
			// example, when is_nan of the input is a constant 0.
			if(out_link.nan==null||
				out_link.nan.width==0 && out_link.nan.bias==0)
			{
				out_link.nan = null;
			}
			if(out_link.of==null||
				out_link.of.width==0 && out_link.of.bias==0)
			{
				out_link.of = null;
			}
			if(out_link.uf==null||
				out_link.uf.width==0 && out_link.uf.bias==0)
			{
				out_link.uf = null;
			}
			out_link.specified = true;
			func.done = true;
			return true;
		}

		/// <summary>
		/// Converts a value to its truth value with is_true. NaN is carried only under the
		/// propagate policy, and only when the input can be NaN, in the same two forms as in
		/// not_coder.
		/// </summary>
		public static bool notnot_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			module.let(out_link.man, module.mod_wire(module.is_true(in1_link)));
			if (eiviron.nan_result == Eiviron.NAN_PROPA && !module.never_nan(in1_link))
			{
				if (eiviron.nan_wire)
				{
					// NaN is propagated
					out_link.nan = new Wire(out_link.name + "_nan", module);
					module.let(out_link.nan, module.mod_wire(module.is_nan(in1_link)));
				}
				else
				{
					// NaN is flaged
					out_link.of = new Wire(out_link.name + "_of", module);
					module.let(out_link.of, module.mod_wire(module.is_nan(in1_link)));
					out_link.uf = new Wire(out_link.name + "_uf", module);
					module.let(out_link.uf, module.mod_wire(module.is_nan(in1_link)));
				}
			}
			out_link.specified = true;
			func.done = true;
			return true;
		}

		/// <summary>
		/// Like not_coder's value, but negated: neg turns the 0-or-1 truth value into 0 or -1. NaN
		/// handling follows notnot_coder.
		/// </summary>
		public static bool signot_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			module.let(out_link.man, module.mod_wire(module.neg(module.is_false(in1_link))));
			if (eiviron.nan_result == Eiviron.NAN_PROPA && !module.never_nan(in1_link))
			{
				if (eiviron.nan_wire)
				{
					// NaN is propagated
					out_link.nan = new Wire(out_link.name + "_nan", module);
					module.let(out_link.nan, module.mod_wire(module.is_nan(in1_link)));
				}
				else
				{
					// NaN is flaged
					out_link.of = new Wire(out_link.name + "_of", module);
					module.let(out_link.of, module.mod_wire(module.is_nan(in1_link)));
					out_link.uf = new Wire(out_link.name + "_uf", module);
					module.let(out_link.uf, module.mod_wire(module.is_nan(in1_link)));
				}
			}
			out_link.specified = true;
			func.done = true;
			return true;
		}

		/// <summary>
		/// Signed form of notnot_coder: the truth value negated, giving 0 or -1, with the same
		/// conditional NaN carriage.
		/// </summary>
		public static bool signotnot_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link in1_link = null;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			out_link = func.outports[0].link;
			module.let(out_link.man, module.mod_wire(module.neg(module.is_true(in1_link))));
			if (eiviron.nan_result == Eiviron.NAN_PROPA && !module.never_nan(in1_link))
			{
				if (eiviron.nan_wire)
				{
					// NaN is propagated
					out_link.nan = new Wire(out_link.name + "_nan", module);
					module.let(out_link.nan, module.mod_wire(module.is_nan(in1_link)));
				}
				else
				{
					// NaN is flaged
					out_link.of = new Wire(out_link.name + "_of", module);
					module.let(out_link.of, module.mod_wire(module.is_nan(in1_link)));
					out_link.uf = new Wire(out_link.name + "_uf", module);
					module.let(out_link.uf, module.mod_wire(module.is_nan(in1_link)));
				}
			}
			out_link.specified = true;
			func.done = true;
			return true;
		}

		/// <summary>
		/// Exposes a link's overflow wire as a value. It checks done and the input by hand rather
		/// than calling io_check.
		/// </summary>
		public static bool of_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Module work_module;
			Link in_link = null; ;
			Link link2;

			if(func.done)
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			if(!in_link.specified)
			{
				return false;
			}
			out_link = func.outports[0].link;
			// With no of wire, the output becomes the constant 0 and an error line goes to the
			// list. Even so, true is returned, so the func still counts as done and passes do not
			// stall on it.
			if(in_link.of == null)
			{
				out_link.man.minimum = 0;
				out_link.man.maximum = 0;
				out_link.man.bias = 0;
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.certain = true;
				out_link.specified = true;
				func.done = true;
				list.Add("*** error(of_coder): no input");
				return true;
			}
			// A constant of, with range 0..0, yields its bias as a constant output.
			if(in_link.of.minimum==0&&in_link.of.maximum==0)
			{
				out_link.man.minimum = 0;
				out_link.man.maximum = 0;
				out_link.man.bias = in_link.of.bias;
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.certain = true;
				out_link.specified = true;
				func.done = true;
				return true;
			}
			// A live of is copied into a certain output through a "_of" child module.
			work_module = new Module("_of", module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in_link);
			Link out_link_real = new Link("out", work_module);
			work_module.let(out_link_real.man, work_module.mod_wire(link2.of));
			out_link_real.certain = true;
			work_module.set_outlink(out_link, out_link_real, list);
			func.done = true;
			out_link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Underflow counterpart of of_coder, with the same three cases: no wire, constant wire,
		/// live wire.
		/// </summary>
		public static bool uf_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Module work_module;
			Link in_link = null; ;
			Link link2;

			if(func.done)
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			if(!in_link.specified)
			{
				return false;
			}
			out_link = func.outports[0].link;
			if(in_link.uf==null)
			{
				out_link.man.minimum = 0;
				out_link.man.maximum = 0;
				out_link.man.bias = 0;
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.certain = true;
				out_link.specified = true;
				func.done = true;
				list.Add("*** error(uf_coder): no input");
				return true;
			}
			if(in_link.uf.minimum==0&&in_link.uf.maximum==0)
			{
				out_link.man.minimum = 0;
				out_link.man.maximum = 0;
				out_link.man.bias = in_link.uf.bias;
				out_link.exp = null;
				out_link.of = null;
				out_link.uf = null;
				out_link.certain = true;
				out_link.specified = true;
				func.done = true;
				return true;
			}
			work_module = new Module("_uf", module, list, eiviron, coder_errors, coder_ln);
			link2 = work_module.make_inlink("in1", in_link);
			Link out_link_real = new Link("out", work_module);
			work_module.let(out_link_real.man, work_module.mod_wire(link2.uf));
			out_link_real.certain = true;
			work_module.set_outlink(out_link, out_link_real, list);
			func.done = true;
			out_link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Clamps an out-of-range value to its representable limits and turns NaN into 0. The cases
		/// are tried in order: NaN certain, overflow certain, underflow certain, then possible
		/// flags without NaN, then possible flags with possible NaN. A flag counts as certain when
		/// its signed range excludes 0, for example s_min 1 and s_max 1.
		/// </summary>
		public static bool clip_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link in_link = null;
			Link out_link = null;
			Wire nan_tmp = null;
			Wire nan_tmp2, uf_tmp3;
			Link out_link_tmp, out_link_tmp2;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in_link = func.inports[0].link;
			out_link = func.outports[0].link;
			nan_tmp = module.is_nan(in_link);
			if(nan_tmp!=null&&(nan_tmp.s_max<0||nan_tmp.s_min>0))
			{
				// A certain NaN gives the constant 0, whatever else is set.
				out_link.man.set_prop(in_link.certain, 0, 0, 0);
			}
			else if(in_link.of!=null&&(in_link.of.s_max<0||in_link.of.s_min>0)&&(nan_tmp==null||nan_tmp.width==0&&nan_tmp.bias==0))
			{
				// Certain overflow with no possible NaN: set_max writes the largest value.
				module.set_max(out_link, in_link);
			}
			else if(in_link.of!=null&&(in_link.of.s_max<0||in_link.of.s_min>0))
			{
				// Certain overflow with possible NaN: NaN selects 0, and otherwise the mantissa's
				// largest value is used as a constant.
				module.mpx(out_link.man, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(in_link.man.s_max, in_link.certain));
				if(in_link.exp != null)
				{
					out_link.exp = new Wire(out_link.name + "_exp", module);
					// For a non-negative top, the largest value uses the largest exponent. For an
					// all-negative mantissa, the value nearest zero uses the smallest exponent.
					if(in_link.man.s_max>=0)
					{
						out_link.exp.set_prop(true, 0, 0, in_link.exp.s_max);
					}
					else
					{
						out_link.exp.set_prop(true, 0, 0, in_link.exp.s_min);
					}
				}
			}
			else if(in_link.uf!=null&&(in_link.uf.s_max<0||in_link.uf.s_min>0)&&(nan_tmp==null||nan_tmp.width==0&&nan_tmp.bias==0))
			{
				module.set_min(out_link, in_link);
			}
			else if(in_link.uf!=null&&(in_link.uf.s_max<0||in_link.uf.s_min>0))
			{
				// Mirror for underflow, where NaN selects 0 and otherwise the mantissa's smallest
				// value is used.
				module.mpx(out_link.man, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(in_link.man.s_min, in_link.certain));
				if(in_link.exp != null)
				{
					out_link.exp = new Wire(out_link.name + "_exp", module);
					// The most negative value is reached with the largest exponent when the
					// mantissa's minimum is not positive, and otherwise with the smallest
					// exponent.
					if(in_link.man.s_min<=0)
					{
						out_link.exp.set_prop(true, 0, 0, in_link.exp.s_max);
					}
					else
					{
						out_link.exp.set_prop(true, 0, 0, in_link.exp.s_min);
					}
				}
			}
			else if(nan_tmp==null||nan_tmp.width==0&&nan_tmp.bias==0)
			{
				// Neither flag is live, so the input passes through unchanged, side wires
				// included.
				if(in_link.of == null || in_link.of.width==0 && in_link.of.bias==0)
				{
					if(in_link.uf == null || in_link.uf.width==0 && in_link.uf.bias==0)
					{
						module.let(out_link.man, module.mod_wire(in_link.man));
						if(in_link.exp != null)
						{
							out_link.exp = module.let(out_link.name + "_exp", module.mod_wire(in_link.exp));
						}
						if(in_link.of != null)
						{
							out_link.of = module.let(out_link.name + "_of", module.mod_wire(in_link.of));
						}
						if(in_link.uf != null)
						{
							out_link.uf = module.let(out_link.name + "_uf", module.mod_wire(in_link.uf));
						}
						if(in_link.nan != null)
						{
							out_link.nan = module.let(out_link.name + "_nan", module.mod_wire(in_link.nan));
						}
					}
				}
				// Only overflow is live: set_max_if replaces the value by the maximum wherever of
				// is set.
				if(in_link.of!=null&&(in_link.of.width!=0 || in_link.of.bias!=0) && (in_link.uf==null || in_link.uf.width==0 && in_link.uf.bias==0))
				{
					module.set_max_if(out_link, null, in_link.of, in_link);
				}
				if((in_link.of == null || in_link.of.width==0 && in_link.of.bias==0) && in_link.uf!=null&&(in_link.uf.width!=0 || in_link.uf.bias!=0))
				{
					module.set_min_if(out_link, null, in_link.uf, in_link);
				}
				// Both flags are live: the overflow clamp goes into a temporary link, and the
				// underflow clamp then reads that link.
				if(in_link.of!=null && (in_link.of.width!=0 || in_link.of.bias!=0) && in_link.uf!=null && (in_link.uf.width!=0 || in_link.uf.bias!=0))
				{
					out_link_tmp = module.tmp_link();
					module.set_max_if(out_link_tmp, null, in_link.of, in_link);
					module.set_min_if(out_link, null, in_link.uf, out_link_tmp);
				}
			}
			else
			{
				// Possible NaN: the same clamps as above, but each result passes through a final
				// mpx that gives 0 wherever NaN is set.
				if(in_link.of == null || in_link.of.width==0 && in_link.of.bias==0)
				{
					if(in_link.uf == null || in_link.uf.width==0 && in_link.uf.bias==0)
					{
						module.mpx(out_link.man, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(in_link.man));
						if(in_link.exp!=null)
						{
							out_link.exp = new Wire(out_link.name + "_exp", module);
							module.mpx(out_link.exp, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(in_link.exp));
						}
					}
				}
				if(in_link.of!=null&&(in_link.of.width!=0 || in_link.of.bias!=0) && (in_link.uf==null || in_link.uf.width==0 && in_link.uf.bias==0))
				{
					// set_max_if writes into a temporary wire here, so that the NaN mpx has the
					// last word on the output mantissa.
					uf_tmp3 = module.tmp_wire();
					module.set_max_if(out_link, uf_tmp3, in_link.of, in_link);
					module.mpx(out_link.man, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(uf_tmp3));
				}
				if((in_link.of == null || in_link.of.width==0 && in_link.of.bias==0) && in_link.uf!=null&&(in_link.uf.width!=0 || in_link.uf.bias!=0))
				{
					nan_tmp2 = module.tmp_wire();
					module.set_min_if(out_link, nan_tmp2, in_link.uf, in_link);
					module.mpx(out_link.man, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(nan_tmp2));
				}
				if(in_link.of!=null && (in_link.of.width!=0 || in_link.of.bias!=0) && in_link.uf!=null && (in_link.uf.width!=0 || in_link.uf.bias!=0))
				{
					out_link_tmp2 = module.tmp_link();
					module.set_max_if(out_link_tmp2, null, in_link.of, in_link);
					Wire tmp = module.tmp_wire();
					module.set_min_if(out_link, tmp, in_link.uf, out_link_tmp2);
					module.mpx(out_link.man, module.mod_true(nan_tmp), module.mod_wire(0, true), module.mod_wire(tmp));
				}
			}
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Halves the mantissa and adds 1 to the exponent, keeping the value except for the dropped
		/// low bit: m * 2^e becomes (m/2) * 2^(e + 1). Side flags are copied when present.
		/// </summary>
		public static bool reduce_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link prev;
			ModWire modwire;

			if(func.done)
			{
				return false;
			}
			int coder_ln = func.ln;
			prev = func.inports[0].link;
			if(!prev.specified)
			{
				return false;
			}
			out_link = func.outports[0].link;
			if(out_link.exp == null)
			{
				out_link.exp = new Wire(out_link.name+"_exp", true, module);
			}
			if(prev.exp!=null)
			{
				module.let(out_link.exp, module.mod_wire(prev.exp));
				out_link.exp.bias = prev.exp.bias + 1;
			}
			else
			{
				// Without an input exponent, the output exponent is the constant 1.
				out_link.exp.maximum = 0;
				out_link.exp.minimum = 0;
				out_link.exp.bias = 1;
			}
			modwire = module.mod_wire(prev.man, 0, -1);
			module.let(out_link.man, modwire);
			// The range limits are halved with truncation. The bias becomes (b + 1) / 2, so bias 5
			// gives 3 and bias -5 gives -2.
			out_link.man.minimum = prev.man.minimum/2;
			out_link.man.maximum = prev.man.maximum/2;
			out_link.man.bias = (prev.man.bias+1) / 2;
			if(prev.of!=null)
			{
				out_link.of = module.let(out_link.name+"_of", module.mod_wire(prev.of));
			}
			if(prev.uf!=null)
			{
				out_link.uf = module.let(out_link.name+"_uf", module.mod_wire(prev.uf));
			}
			if(prev.nan!=null)
			{
				out_link.nan = module.let(out_link.name+"_nan", module.mod_wire(prev.nan));
			}
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// General form of reduce_coder. The shift comes from the optional second input's bias,
		/// clamped to at least 0, and defaults to 1. Limits and bias go through ex_val with the
		/// negated shift instead of plain halving.
		/// </summary>
		public static bool reduce2_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Link out_link;
			Link prev;
			int shift_val;
			ModWire modwire;

			if(func.done)
			{
				return false;
			}
			int coder_ln = func.ln;
			prev = func.inports[0].link;
			if(!prev.specified)
			{
				return false;
			}
			out_link = func.outports[0].link;
			// A variable second input is reported as an error, but its bias is still used as the
			// shift.
			if(func.inports.Count > 1)
			{
				shift_val = (int)(func.inports[1].link.man.bias);
				if(shift_val < 0)
				{
					shift_val = 0;
				}
				if(func.inports[1].link.man.width != 0)
				{
					coder_errors.Add(func.ln, "2nd parameter of reduce should be constant");
				}
			}
			else
			{
				shift_val = 1;
			}
			if(out_link.exp == null)
			{
				out_link.exp = new Wire(out_link.name+"_exp", true, module);
			}
			if(prev.exp!=null)
			{
				module.let(out_link.exp, module.mod_wire(prev.exp));
				out_link.exp.bias = prev.exp.bias + shift_val;
			}
			else
			{
				out_link.exp.maximum = 0;
				out_link.exp.minimum = 0;
				out_link.exp.bias = shift_val;
			}
			modwire = module.mod_wire(prev.man, 0, -shift_val);
			module.let(out_link.man, modwire);
			out_link.man.minimum = Uty.ex_val(prev.man.minimum, -shift_val, module);
			out_link.man.maximum = Uty.ex_val(prev.man.maximum, -shift_val, module);
			out_link.man.bias = Uty.ex_val(prev.man.bias, -shift_val, module);
			if(prev.of!=null)
			{
				out_link.of = module.let(out_link.name+"_of", module.mod_wire(prev.of));
			}
			if(prev.uf!=null)
			{
				out_link.uf = module.let(out_link.name+"_uf", module.mod_wire(prev.uf));
			}
			if(prev.nan!=null)
			{
				out_link.nan = module.let(out_link.name+"_nan", module.mod_wire(prev.nan));
			}
			func.done = true;
			out_link.specified = true;
			return true;
		}

		/// <summary>
		/// Converts in1 to the fixed format described by in2, whose mantissa range, bias and
		/// exponent serve as a template. in1 is shifted to the template's exponent and checked
		/// against the template's range to build of and uf. The output takes the template's
		/// mantissa and exponent properties and is certain at full width.
		/// </summary>
		public static bool tofix_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			Link in1_link, in2_link;
			Link link2, link3;
			Wire tmp;
			Wire tmp2;
			long tmp3, tmp4;
			Link out_link;
			Wire g_type, l_type;
			long l_type_val;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			in1_link = func.inports[0].link;
			in2_link = func.inports[1].link;
			work_module = new Module("_to_fix", module, list, eiviron, coder_errors, coder_ln);
			// At this point l_type_val only feeds the description; it is recomputed from the
			// imported link below.
			if(in2_link.exp!=null)
			{
				l_type_val = in2_link.exp.bias;
			}
			else
			{
				l_type_val = 0;
			}
			work_module.description = string.Format("to fix: man({0}~{1}) exp({2})", in2_link.man.minimum, in2_link.man.maximum, l_type_val);
			link2 = work_module.make_inlink("in1", in1_link);
			link3 = work_module.make_inlink("in2", in2_link);
			out_link = new Link("out", work_module);
			// The shift is in1's exponent plus the negated template exponent, so a template
			// exponent of -4 gives l_type_val 4.
			if(link3.exp!=null)
			{
				l_type_val = -link3.exp.bias;
			}
			else
			{
				l_type_val = 0;
			}
			Wire tmp_tmp2 = work_module.simple("sb_in1", link2.exp, l_type_val);
			l_type = tmp_tmp2;
			tmp = new Wire("result", work_module);
			work_module.make_shift(tmp, work_module.simple(link2.man), tmp_tmp2, false);
			l_type_val = link3.man.maximum;
			tmp3 = l_type_val + link3.man.bias;
			tmp4 = link3.man.minimum + link3.man.bias;
			// When the shifted value's top can exceed the template's top, u_space = template top
			// minus value is built. If u_space can be negative, its sign becomes of, ORed with any
			// live of the input already had. Otherwise the input's of is copied.
			if(tmp.maximum + tmp.bias > link3.man.maximum + link3.man.bias)
			{
				tmp2 = work_module.sub("u_space", work_module.mod_wire(tmp3, link3.certain), work_module.mod_wire(tmp));
				g_type = work_module.simple(tmp2);
				if(g_type.minimum<0)
				{
					out_link.of = new Wire("out_of", true, 0, 1, 0, work_module);
					if(link2.of==null||
						link2.of.width==0 && link2.of.bias ==0)
					{
						work_module.let(out_link.of, work_module.mod_sgn(g_type));
						out_link.of.set_prop(0, 1, 0);
					}
					else
					{
						work_module.make_or_sgn(out_link.of, link2.of, g_type);
					}
					out_link.of.set_prop(0, 1, 0);
				}
			}
			else
			{
				out_link.of = work_module.let(out_link.name+"_of", work_module.mod_wire(link2.of));
			}
			// The same test for the bottom: l_space = value minus template bottom, and its sign
			// drives uf.
			if(tmp.minimum + tmp.bias < link3.man.minimum + link3.man.bias)
			{
				tmp2 = work_module.sub("l_space", work_module.mod_wire(tmp), work_module.mod_wire(tmp4, link3.certain));
				g_type = work_module.simple(tmp2);
				if(g_type.minimum<0)
				{
					out_link.uf = new Wire("out_uf", true, 0, 1, 0, work_module);
					if(link2.uf==null||
						link2.uf.width==0 && link2.uf.bias ==0)
					{
						work_module.let(out_link.uf, work_module.mod_sgn(g_type));
					}
					else
					{
						work_module.make_or_sgn(out_link.uf, link2.uf, g_type);
					}
					out_link.uf.set_prop(0, 1, 0);
				}
			}
			else
			{
				out_link.uf = work_module.let(out_link.name+"_uf", work_module.mod_wire(link2.uf));
			}
			// The input's NaN wire is copied as it is; the range checks above do not affect it.
			out_link.nan =  work_module.let(out_link.name+"_nan", work_module.mod_wire(link2.nan));
			if(link3.exp!=null&&link3.exp.bias!=0)
			{
				if(out_link.exp == null)
				{
					out_link.exp = new Wire("out_exp", work_module);
				}
				out_link.exp.set_prop(true, 0, 0, link3.exp.bias);
				work_module.let(out_link.exp, work_module.mod_wire(0));
			}
			// The template's bias is subtracted from the value, and copy then gives the output
			// mantissa the template's properties.
			if(link3.man.bias != 0)
			{
				work_module.sub(out_link.man, work_module.mod_wire(tmp), work_module.mod_wire(link3.man.bias, link3.certain));
			}
			else
			{
				work_module.let(out_link.man, work_module.mod_wire(tmp));
			}
			out_link.man.copy(link3.man);
			if(link3.exp != null)
			{
				out_link.exp = new Wire(out_link.name+"_exp", work_module);
				out_link.exp.copy(link3.exp);
			}
			// The converted value counts as certain at its full signed width.
			out_link.certain = true;
			out_link.guaranteed_bits = out_link.man.swidth;
			work_module.set_outlink(func.outports[0].link, out_link, list);
			func.done = true;
			func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Applies a variable exponent to the mantissa as a barrel shifter, inside a "_full_fix"
		/// child module. Each bit of the unsigned exponent view selects either the value shifted by
		/// that bit's weight or the value left as it is. The weights go 1, 2, 4, 8, so an exponent
		/// of 5 (binary 101) applies shifts of 1 and 4.
		/// </summary>
		public static bool fullfix_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module = null;
			Link in_link;
			Link out_link = null;
			Wire out_buf = null;
			int exp_bit, get_bit;
			Wire get_exp;
			System.Collections.Generic.List<ModWire> nd_node_elem = null;
			Wire wtmp = null;
			Wire nan_tmp, uf_tmp, of_tmp;

			if(!io_check(func, 1, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			work_module = new Module("_full_fix", module, list, eiviron, coder_errors, coder_ln);
			in_link = work_module.make_inlink("in1",func.inports[0].link);
			out_link = new Link("out", work_module);
			out_buf =  work_module.simple(in_link.man);
			// unsig gives the exponent as tested bits plus a bias. That bias is not covered by the
			// bits and stays behind as the output's constant exponent.
			get_exp = work_module.unsig(in_link.exp);
			exp_bit = 1;
			for(get_bit=0;get_bit<get_exp.width;get_bit++)
			{
				nd_node_elem = new System.Collections.Generic.List<ModWire>();
				nd_node_elem.Add(work_module.mod_wire_bit(get_exp, get_bit));
				nd_node_elem.Add(work_module.mod_wire(out_buf, exp_bit));
				nd_node_elem.Add(work_module.mod_wire(out_buf));
				// Each stage's maximum is the previous maximum scaled by ex_val with the stage's
				// weight, which sizes the stage for the shifted case.
				wtmp = work_module.tmp_wire(true, 0, Uty.ex_val(out_buf.maximum, exp_bit, work_module), 0);
				work_module.mod_node(Node.MPX, wtmp, work_module.mod_wire_bit(get_exp, get_bit), work_module.mod_wire(out_buf, exp_bit), work_module.mod_wire(out_buf));
				out_buf = wtmp;
				exp_bit *= 2;
			}
			work_module.let(out_link.man, work_module.mod_wire(out_buf));
			out_link.exp = new Wire(out_link.name+"_exp", true, 0, 0, get_exp.bias, work_module);
			out_link.certain = in_link.certain;
			if(out_link.certain)
			{
				out_link.guaranteed_bits = in_link.guaranteed_bits;
			}
			else
			{
				out_link.error_ratio = in_link.error_ratio;
			}
			func.done = true;
			out_link.specified = true;
			if(in_link.of==null)
			{
				of_tmp = null;
			}
			else
			{
				of_tmp = work_module.let(out_link.name+"_of", work_module.mod_wire(in_link.of));
			}
			out_link.of = of_tmp;
			if(in_link.uf==null)
			{
				uf_tmp = null;
			}
			else
			{
				uf_tmp = work_module.let(out_link.name+"_uf", work_module.mod_wire(in_link.uf));
			}
			out_link.uf = uf_tmp;
			if(in_link.nan==null)
			{
				nan_tmp = null;
			}
			else
			{
				nan_tmp = work_module.let(out_link.name+"_nan", work_module.mod_wire(in_link.nan));
			}
			out_link.nan = nan_tmp;
			work_module.set_outlink(func.outports[0].link, out_link, list);
			func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Raises in1 to the power in2 inside a "_power" child module. A constant exponent unrolls
		/// exactly the squarings, roots and multiplies that its bits require. A variable exponent
		/// builds the full chain, with a multiplexer per exponent bit. Negative exponents end in a
		/// reciprocal, which gives NaN for a zero base.
		/// </summary>
		public static bool power_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module = null;
			Link in_link, exp_link, out_link;
			int coder_ln;
			Link int_link, frac_link, square_link, root_link, res_link, inv_link, inv_nz_link, const_link;
			Link ip_link, sq_link, ipt_link, fp_link, rt_link, fpt_link;
			Wire exp_buf, exp_tmp2;
			System.Collections.Generic.List<bool> calc = null;
			System.Collections.Generic.List<bool> frac_calc = null;
			int exp_neg_bit, exp_bit, expbit, frac_bit, for_exp, sqrt_cnt;
			int pow_exp_size, pow_int1_size, pow_work_size;
			long exp_val, exp_frac;

			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			coder_ln = func.ln;
			work_module = new Module("_power", module, list, eiviron, coder_errors, coder_ln);
			in_link = work_module.make_inlink("in1", func.inports[0].link);
			exp_link = work_module.make_inlink("in2", func.inports[1].link);
			out_link = new Link("out", work_module);
			// The exponent is treated as certain, and its NaN, of and uf wires are ignored, each
			// with a warning.
			if(!exp_link.certain)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0} assumed as certain value", func.inports[1].link.name));
			}
			if(exp_link.nan!=null)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0}_nan ignored", func.inports[1].link.name));
			}
			if(exp_link.of!=null)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0}_of ignored", func.inports[1].link.name));
			}
			if(exp_link.uf!=null)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0}_uf ignored", func.inports[1].link.name));
			}
			bool pow_in2_pure;
			// A constant exponent has a zero-width mantissa and an exponent that is absent or of
			// zero width.
			if(exp_link.man.width==0) // pure number
			{
				pow_in2_pure = true;
			}
			else
			{
				pow_in2_pure = false;
			}
			if(exp_link.exp != null)
			{
				if(pow_in2_pure==true && exp_link.exp.width==0)
				{ // pure number
					pow_in2_pure = true;
				}
				else
				{
					pow_in2_pure = false;
				}
			}
			if(pow_in2_pure)
			{
				bool minus_zero;
				if (exp_link.man.bias < 0)
				{
					minus_zero = true;
				}
				else
				{
					minus_zero = false;
				}
				calc = new System.Collections.Generic.List<bool>();
				long exp_work;
				if (exp_link.man.bias >= 0)
				{
					exp_work = exp_link.man.bias;
				}
				else
				{
					exp_work = -exp_link.man.bias;
				}
				double exp_work2;
				if(exp_link.exp != null)
				{
					exp_work2 = Uty.fexp2(exp_link.exp.bias);
				}
				else
				{
					exp_work2 = 1;
				}
				// For mantissa bias 5 with exponent bias -2, exp_val is the truncated product 1
				// and exp_frac is 5 % 4 = 1.
				exp_val = (long)(exp_work*exp_work2);
				if(exp_link.exp != null && exp_link.exp.bias < 0)
				{
					long exp_work3;
					if (exp_link.man.bias >= 0)
					{
						exp_work3 = exp_link.man.bias;
					}
					else
					{
						exp_work3 = -exp_link.man.bias;
					}
					exp_frac = exp_work3 % Uty.exp2(-exp_link.exp.bias);
				}
				else
				{
					exp_frac = 0;
				}
				// calc lists the bits of the integer part starting from the least significant; 5
				// gives true, false, true.
				while(exp_val != 0)
				{
					calc.Add((exp_val & 1) != 0);
					exp_val = exp_val / 2;
				}
				frac_calc = new System.Collections.Generic.List<bool>();
				if(exp_link.exp != null && exp_link.exp.bias < 0)
				{
					// The fractional bits are stored most significant first, so frac_calc[k]
					// (weight 2^-(k+1)) selects the square root taken at step k+1, and the
					// selected roots are multiplied together below. For 1.25, exp_frac = 1 of 2^2
					// gives [false, true]: the fourth root.
					long frac_weight = Uty.exp2(-exp_link.exp.bias);
					while(exp_frac != 0)
					{
						frac_weight = frac_weight / 2;
						frac_calc.Add(exp_frac >= frac_weight);
						exp_frac = exp_frac % frac_weight;
					}
				}
				square_link = in_link;
				if(calc.Count != 0 && calc[0])
				{
					int_link = in_link;
				}
				else
				{
					int_link = null;
				}
				// Square and multiply: square_link is squared at each step and multiplied into
				// int_link wherever the bit is set. For exponent 5, int_link starts as x, step 1
				// squares to x^2, which goes unused, and step 2 squares to x^4, so int_link
				// becomes x * x^4 = x^5.
				for(for_exp = 1; for_exp < calc.Count; for_exp++)
				{
					sq_link = new Link(string.Format("sq_{0}", for_exp), work_module);
					work_module.mmul_sq(sq_link, square_link, coder_ln);
					square_link = sq_link;
					if(calc[for_exp])
					{
						if(int_link != null)
						{
							ipt_link = new Link(string.Format("int_{0}", for_exp), work_module);
							work_module.mmul(ipt_link, int_link, sq_link, coder_ln);
							int_link = ipt_link;
						}
						else
						{
							int_link = sq_link;
						}
					}
				}
				root_link = in_link;
				frac_link = null;
				// Roots work the same way for the fractional bits: the root taken at step k is
				// x^(1/2^(k+1)).
				for(sqrt_cnt = 0; sqrt_cnt < frac_calc.Count; sqrt_cnt++)
				{
					rt_link = new Link(string.Format("rt_{0}", sqrt_cnt), work_module);
					work_module.sqrt(rt_link, root_link, coder_ln);
					root_link = rt_link;
					if(frac_calc[sqrt_cnt])
					{
						if(frac_link != null)
						{
							fpt_link = new Link(string.Format("frac_{0}", sqrt_cnt), work_module);
							work_module.mmul(fpt_link, frac_link, rt_link, coder_ln);
							frac_link = fpt_link;
						}
						else
						{
							frac_link = rt_link;
						}
					}
				}
				// A negative exponent takes the reciprocal 1 / res through mdiv_ps. When res has
				// limit flags, a res beyond its range gives 0 instead. A zero res or a NaN res
				// raises NaN, shown as both flags in flag mode.
				if(minus_zero && (int_link != null || frac_link != null))
				{
					if(int_link != null && frac_link != null)
					{
						res_link = new Link("res", work_module);
						work_module.mmul(res_link, int_link, frac_link, coder_ln);
					}
					else if(int_link != null)
					{
						res_link = int_link;
					}
					else
					{
						res_link = frac_link;
					}
					const_link = new Link("const_1", work_module);
					const_link.man.set_prop(true, 0, 0, 1);
					if(res_link.of == null && res_link.uf == null)
					{
						inv_nz_link = out_link;
					}
					else
					{
						inv_nz_link = new Link("out_nz", work_module);
					}
					work_module.mdiv_ps(inv_nz_link, null, const_link, res_link);
					if(res_link.of != null || res_link.uf != null)
					{
						const_link = new Link("const_0", work_module);
						const_link.man.set_prop(true, 0, 0, 0);
						work_module.mpx(out_link, work_module.mod_wire(work_module.over(res_link)), const_link, inv_nz_link);
						if(inv_nz_link.exp != null)
						{
							out_link.exp = work_module.new_wire(out_link.name+"_exp");
							work_module.let(out_link.exp, work_module.mod_wire(inv_nz_link.exp));
						}
					}
					// zero_res marks a zero base result, whose reciprocal has no value.
					Wire zero_res = work_module.zero(res_link.man);
					if (eiviron.nan_wire)
					{
						out_link.nan = work_module.new_wire(out_link.name + "_nan");
						work_module.or_flag(out_link.nan, zero_res, false, res_link.nan, false);
					}
					else
					{
						out_link.of = work_module.new_wire(out_link.name + "_of");
						out_link.uf = work_module.new_wire(out_link.name + "_uf");
						work_module.or_flag(out_link.of, zero_res, false, res_link.nan, false);
						work_module.let(out_link.uf, work_module.mod_wire(out_link.of));
					}
				}
				else
				{
					if(int_link != null && frac_link != null)
					{
						work_module.mmul(out_link, int_link, frac_link, coder_ln);
					}
					else if(int_link != null)
					{
						work_module.let(out_link, int_link);
					}
					else if(frac_link != null)
					{
						work_module.let(out_link, frac_link);
					}
					else
					{
						// An exponent of 0 gives the constant 1.
						out_link.man.set_prop(0, 0, 1);
						out_link.exp = null;
					}
				}
			}
			else
			{
				// Variable exponent: the absolute value of in2's mantissa, shifted by in2's own
				// exponent bits as in fullfix_coder, gives exp_tmp2. exp_bit is the weight of
				// exp_tmp2's bit 0, so a negative exp_bit means that -exp_bit of its bits are
				// fractional.
				Wire modwire;
				modwire = work_module.simple(exp_link.man);
				Wire absres = work_module.abs(modwire);
				Wire signal = null;
				if(modwire.sd)
				{
					signal = work_module.new_wire("sgn_in2");
					work_module.let(signal, work_module.mod_sgn(modwire));
				}
				exp_buf = work_module.unsig(exp_link.exp);
				expbit = 1;
				if(exp_buf!=null)
				{
					for(for_exp=0;for_exp<exp_buf.width;for_exp++)
					{
						Wire extmp = work_module.tmp_wire(true, 0, Uty.ex_val(absres.maximum, expbit, work_module), 0);
						work_module.mod_node(Node.MPX, extmp, work_module.mod_wire_bit(exp_buf, for_exp), work_module.mod_wire(absres, expbit), work_module.mod_wire(absres));
						absres = extmp;
						expbit *= 2;
					}
				}
				long tmp;
				if(exp_buf==null)
				{
					tmp = 0;
				}
				else
				{
					tmp = exp_buf.bias;
				}
				exp_tmp2 = absres;
				exp_bit = (int)(tmp);
				// A working width is computed only when the base is uncertain, the exponent has
				// fractional bits, or the exponent can be negative. It is the base bits plus 1
				// plus half the exponent width rounded down; 8 guaranteed bits and width 5 give
				// 11. Otherwise -1 is passed.
				if(in_link.certain==false || exp_bit<0 || signal!=null)
				{
					if(in_link.certain)
					{
						pow_exp_size = in_link.guaranteed_bits;
					}
					else
					{
						pow_exp_size = in_link.man.swidth;
					}
					pow_int1_size = pow_exp_size+1;
					pow_work_size = pow_int1_size + (exp_tmp2.width-1)/2;
				}
				else
				{
					pow_int1_size = -1;
					pow_work_size = -1;
				}

				// int_link starts as the constant 1, so an exponent whose bits are all clear
				// leaves the product at 1.
				int_link = new Link("int1", work_module);
				int_link.man.set_prop(true, 0, 0, 1);
				int_link.exp = null;
				square_link = in_link;
				const_link = new Link("link_1", work_module);
				const_link.man.set_prop(true, 0, 0, 1);
				if(exp_tmp2 == null)
				{
					return false;
				}
				// for_exp is the log of the power-of-two weight. Bit for_exp - exp_bit of exp_tmp2
				// selects whether int_link takes the product with the current square.
				for(for_exp=0;for_exp<=exp_tmp2.width-1+exp_bit;for_exp++)
				{
					ip_link = new Link(string.Format("ip_{0}", for_exp), work_module);
					sq_link = new Link(string.Format("sq_{0}", for_exp), work_module);
					// The last step needs no further square, so none is built.
					if(for_exp!=exp_tmp2.width-1+exp_bit)
					{
						work_module.mmul_sq(sq_link, square_link, pow_work_size, coder_ln);
					}
					exp_neg_bit = for_exp-exp_bit;
					if(exp_neg_bit>=0)
					{
						if(square_link==null)
						{
							return false;
						}
						if(for_exp==0)
						{
							work_module.mpx(ip_link, exp_tmp2, exp_neg_bit, square_link, const_link);
						}
						else
						{
							ipt_link = new Link(string.Format("ipt_{0}", for_exp), work_module);
							work_module.mmul(ipt_link, int_link, square_link, pow_work_size, coder_ln);
							work_module.mpx(ip_link, exp_tmp2, exp_neg_bit, ipt_link, int_link);
						}
					}
					int_link = ip_link;
					square_link = sq_link;
				}
				frac_link = new Link("frac1", work_module);
				frac_link.man.set_prop(true, 0, 0, 1);
				frac_link.exp = null;
				root_link = in_link;
				// Fractional weights run from 2^-1 down to 2^exp_bit. With exp_bit -2, weight 1/2
				// uses bit 1 and the square root, and weight 1/4 uses bit 0 and the fourth root.
				for(exp_neg_bit=-1;exp_neg_bit>=exp_bit;exp_neg_bit--)
				{
					fp_link = new Link(string.Format("fp_{0}",-exp_neg_bit), work_module);
					rt_link = new Link(string.Format("rt_{0}",-exp_neg_bit), work_module);
					work_module.sqrt(rt_link, root_link, pow_work_size, coder_ln);
					frac_bit = exp_neg_bit-exp_bit;
					if(frac_bit<exp_tmp2.width)
					{
						if(exp_neg_bit==-1)
						{
							work_module.mpx(fp_link, exp_tmp2, frac_bit, rt_link, frac_link);
						}
						else
						{
							fpt_link = new Link(string.Format("fpt_{0}",-exp_neg_bit), work_module);
							work_module.mmul(fpt_link, frac_link, rt_link, pow_work_size, coder_ln);
							work_module.mpx(fp_link, exp_tmp2, frac_bit, fpt_link, frac_link);
						}
					}
					frac_link = fp_link;
					root_link = rt_link;
				}
				// A sign wire on in2 selects the reciprocal. Without one, the integer and
				// fractional products are simply multiplied.
				if(signal == null)
				{
					if(int_link!=null && frac_link!=null)
					{
						work_module.mmul(out_link, int_link, frac_link, coder_ln);
					}
					else if(int_link!=null)
					{
						work_module.let(out_link, int_link);
					}
					else if(frac_link!=null)
					{
						work_module.let(out_link, frac_link);
					}
					else
					{
						out_link.man.set_prop(0, 0, 1);
						out_link.exp = null;
					}
				}
				else
				{
					res_link = null;
					if(int_link!=null && frac_link!=null)
					{
						res_link = new Link("res", work_module);
						work_module.mmul(res_link, int_link, frac_link, coder_ln);
					}
					else if(int_link!=null)
					{
						res_link = int_link;
					}
					else if(frac_link!=null)
					{
						res_link = frac_link;
					}
					else
					{
						res_link.man.set_prop(0, 0, 1);
						res_link.exp = null;
					}
					// Reciprocal of res, with the same zero and NaN handling as in the
					// constant-exponent path.
					inv_link = new Link("res_inv", work_module);
					const_link = new Link("const_1", work_module);
					const_link.man.set_prop(true, 0, 0, 1);
					if(res_link.of == null && res_link.uf == null)
					{
						inv_nz_link = inv_link;
					}
					else
					{
						inv_nz_link = new Link("res_inv_nz", work_module);
					}
					work_module.mdiv_ps(inv_nz_link, null, const_link, res_link);
					if(res_link.of != null || res_link.uf != null)
					{
						const_link = new Link("const_0", work_module);
						const_link.man.set_prop(true, 0, 0, 0);
						work_module.mpx(inv_link, work_module.mod_wire(work_module.over(res_link)), const_link, inv_nz_link);
						if(inv_nz_link.exp != null)
						{
							inv_link.exp = work_module.new_wire(inv_link.name+"_exp");
							work_module.let(inv_link.exp, work_module.mod_wire(inv_nz_link.exp));
						}
					}
					Wire zero_res = work_module.zero(res_link.man);
					if (eiviron.nan_wire)
					{
						inv_link.nan = work_module.new_wire(inv_link.name + "_nan");
						work_module.or_flag(inv_link.nan, zero_res, false, res_link.nan, false);
					}
					else
					{
						inv_link.of = work_module.new_wire(inv_link.name + "_of");
						inv_link.uf = work_module.new_wire(inv_link.name + "_uf");
						work_module.or_flag(inv_link.of, zero_res, false, res_link.nan, false);
						work_module.let(inv_link.uf, work_module.mod_wire(inv_link.of));
					}
					// A negative in2 takes the reciprocal; a non-negative one takes res directly.
					work_module.mpx(out_link, work_module.mod_wire(signal), inv_link, res_link);
				}
			}
			work_module.set_outlink(func.outports[0].link, out_link, list);
			out_link.specified = true;
			func.done = true;
			func.outports[0].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Same computation as power_coder, with four extra outputs exposing intermediate links.
		/// Outport 1 gets the first square, outport 2 the integer product after step 0, outport 3
		/// the product after step 1, and outport 4 the final integer product. Only the
		/// variable-exponent path assigns them, but all five outputs are bound and marked specified
		/// in either case.
		/// </summary>
		public static bool power2_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module = null;
			Link in_link, exp_link, out_link;
			int coder_ln;
			Link int_link, frac_link, square_link, root_link, res_link, inv_link, inv_nz_link, const_link;
			Link ip_link, sq_link, ipt_link, fp_link, rt_link, fpt_link;
			Wire exp_buf, exp_tmp2;
			System.Collections.Generic.List<bool> calc = null;
			System.Collections.Generic.List<bool> frac_calc = null;
			int exp_neg_bit, exp_bit, expbit, frac_bit, for_exp, sqrt_cnt;
			int pow_exp_size, pow_int1_size, pow_work_size;
			long exp_val, exp_frac;
			Link chk;
			Link chk1, chk2, chk3;
			chk1 = null;
			chk2 = null;
			chk3 = null;
			chk = null;

			if(!io_check(func, 2, 5, list, eiviron, coder_errors))
			{
				return false;
			}
			coder_ln = func.ln;
			work_module = new Module("_power", module, list, eiviron, coder_errors, coder_ln);
			in_link = work_module.make_inlink("in1", func.inports[0].link);
			exp_link = work_module.make_inlink("in2", func.inports[1].link);
			out_link = new Link("out", work_module);
			// The check links are created up front, so the binding at the end always has all four
			// to work with.
			chk = new Link("chk", work_module);
			chk1 = new Link("chk2", work_module);
			chk2 = new Link("chk3", work_module);
			chk3 = new Link("chk4", work_module);
			if(!exp_link.certain)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0} assumed as certain value", func.inports[1].link.name));
			}
			if(exp_link.nan != null)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0}_nan ignored", func.inports[1].link.name));
			}
			if(exp_link.of != null)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0}_of ignored", func.inports[1].link.name));
			}
			if(exp_link.uf != null)
			{
				coder_errors.add_warning(coder_ln, string.Format("*** warning(power_coder): {0}_uf ignored", func.inports[1].link.name));
			}
			bool pow_in2_pure;
			if(exp_link.man.width==0) // pure number
			{
				pow_in2_pure = true;
			}
			else
			{
				pow_in2_pure = false;
			}
			if(exp_link.exp != null)
			{
				if(pow_in2_pure==true && exp_link.exp.width==0)
				{ // pure number
					pow_in2_pure = true;
				}
				else
				{
					pow_in2_pure = false;
				}
			}
			if(pow_in2_pure)
			{
				bool minus_zero;
				if (exp_link.man.bias < 0)
				{
					minus_zero = true;
				}
				else
				{
					minus_zero = false;
				}
				calc = new System.Collections.Generic.List<bool>();
				long exp_work;
				if (exp_link.man.bias >= 0)
				{
					exp_work = exp_link.man.bias;
				}
				else
				{
					exp_work = -exp_link.man.bias;
				}
				double exp_work2;
				if(exp_link.exp != null)
				{
					exp_work2 = Uty.fexp2(exp_link.exp.bias);
				}
				else
				{
					exp_work2 = 1;
				}
				exp_val = (long)(exp_work*exp_work2);
				if(exp_link.exp != null && exp_link.exp.bias < 0)
				{
					long exp_work3;
					if (exp_link.man.bias >= 0)
					{
						exp_work3 = exp_link.man.bias;
					}
					else
					{
						exp_work3 = -exp_link.man.bias;
					}
					exp_frac = exp_work3 % Uty.exp2(-exp_link.exp.bias);
				}
				else
				{
					exp_frac = 0;
				}
				while(exp_val != 0)
				{
					calc.Add((exp_val & 1) != 0);
					exp_val = exp_val / 2;
				}
				frac_calc = new System.Collections.Generic.List<bool>();
				if(exp_link.exp != null && exp_link.exp.bias < 0)
				{
					long frac_weight = Uty.exp2(-exp_link.exp.bias);
					while(exp_frac != 0)
					{
						frac_weight = frac_weight / 2;
						frac_calc.Add(exp_frac >= frac_weight);
						exp_frac = exp_frac % frac_weight;
					}
				}
				square_link = in_link;
				if(calc.Count != 0 && calc[0])
				{
					int_link = in_link;
				}
				else
				{
					int_link = null;
				}
				for(for_exp = 1; for_exp < calc.Count; for_exp++)
				{
					sq_link = new Link(string.Format("sq_{0}", for_exp), work_module);
					work_module.mmul_sq(sq_link, square_link, coder_ln);
					square_link = sq_link;
					if(calc[for_exp])
					{
						if(int_link != null)
						{
							ipt_link = new Link(string.Format("int_{0}", for_exp), work_module);
							work_module.mmul(ipt_link, int_link, sq_link, coder_ln);
							int_link = ipt_link;
						}
						else
						{
							int_link = sq_link;
						}
					}
				}
				root_link = in_link;
				frac_link = null;
				for(sqrt_cnt = 0; sqrt_cnt < frac_calc.Count; sqrt_cnt++)
				{
					rt_link = new Link(string.Format("rt_{0}", sqrt_cnt), work_module);
					work_module.sqrt(rt_link, root_link, coder_ln);
					root_link = rt_link;
					if(frac_calc[sqrt_cnt])
					{
						if(frac_link != null)
						{
							fpt_link = new Link(string.Format("frac_{0}", sqrt_cnt), work_module);
							work_module.mmul(fpt_link, frac_link, rt_link, coder_ln);
							frac_link = fpt_link;
						}
						else
						{
							frac_link = rt_link;
						}
					}
				}
				if(minus_zero && (int_link != null || frac_link != null))
				{
					if(int_link != null && frac_link != null)
					{
						res_link = new Link("res", work_module);
						work_module.mmul(res_link, int_link, frac_link, coder_ln);
					}
					else if(int_link != null)
					{
						res_link = int_link;
					}
					else
					{
						res_link = frac_link;
					}
					const_link = new Link("const_1", work_module);
					const_link.man.set_prop(true, 0, 0, 1);
					if(res_link.of == null && res_link.uf == null)
					{
						inv_nz_link = out_link;
					}
					else
					{
						inv_nz_link = new Link("out_nz", work_module);
					}
					work_module.mdiv_ps(inv_nz_link, null, const_link, res_link);
					if(res_link.of != null || res_link.uf != null)
					{
						const_link = new Link("const_0", work_module);
						const_link.man.set_prop(true, 0, 0, 0);
						work_module.mpx(out_link, work_module.mod_wire(work_module.over(res_link)), const_link, inv_nz_link);
						if(inv_nz_link.exp != null)
						{
							out_link.exp = work_module.new_wire(out_link.name+"_exp");
							work_module.let(out_link.exp, work_module.mod_wire(inv_nz_link.exp));
						}
					}
					Wire zero_res = work_module.zero(res_link.man);
					if (eiviron.nan_wire)
					{
						out_link.nan = work_module.new_wire(out_link.name + "_nan");
						work_module.or_flag(out_link.nan, zero_res, false, res_link.nan, false);
					}
					else
					{
						out_link.of = work_module.new_wire(out_link.name + "_of");
						out_link.uf = work_module.new_wire(out_link.name + "_uf");
						work_module.or_flag(out_link.of, zero_res, false, res_link.nan, false);
						work_module.let(out_link.uf, work_module.mod_wire(out_link.of));
					}
				}
				else
				{
					if(int_link != null && frac_link != null)
					{
						work_module.mmul(out_link, int_link, frac_link, coder_ln);
					}
					else if(int_link != null)
					{
						work_module.let(out_link, int_link);
					}
					else if(frac_link != null)
					{
						work_module.let(out_link, frac_link);
					}
					else
					{
						out_link.man.set_prop(0, 0, 1);
						out_link.exp = null;
					}
				}
			}
			else
			{
				Wire modwire;
				modwire = work_module.simple(exp_link.man);
				Wire absres = work_module.abs(modwire);
				Wire signal = null;
				if(modwire.sd)
				{
					signal = work_module.new_wire("sgn_in2");
					work_module.let(signal, work_module.mod_sgn(modwire));
				}
				exp_buf = work_module.unsig(exp_link.exp);
				expbit = 1;
				if(exp_buf!=null)
				{
					for(for_exp=0;for_exp<exp_buf.width;for_exp++)
					{
						Wire extmp = work_module.tmp_wire(true, 0, Uty.ex_val(absres.maximum, expbit, work_module), 0);
						work_module.mod_node(Node.MPX, extmp, work_module.mod_wire_bit(exp_buf, for_exp), work_module.mod_wire(absres, expbit), work_module.mod_wire(absres));
						absres = extmp;
						expbit *= 2;
					}
				}

				long tmp;
				if(exp_buf==null)
				{
					tmp = 0;
				}
				else
				{
					tmp = exp_buf.bias;
				}
				exp_tmp2 = absres;
				exp_bit = (int)(tmp);
				if(in_link.certain==false || exp_bit<0 || signal!=null)
				{
					if(in_link.certain)
					{
						pow_exp_size = in_link.guaranteed_bits;
					}
					else
					{
						pow_exp_size = in_link.man.swidth;
					}
					pow_int1_size = pow_exp_size+1;
					pow_work_size = pow_int1_size + (exp_tmp2.width-1)/2;
				}
				else
				{
					pow_int1_size = -1;
					pow_work_size = -1;
				}

				int_link = new Link("int1", work_module);
				int_link.man.set_prop(true, 0, 0, 1);
				int_link.exp = null;
				square_link = in_link;
				const_link = new Link("link_1", work_module);
				const_link.man.set_prop(true, 0, 0, 1);
				if(exp_tmp2 == null)
				{
					return false;
				}
				for(for_exp=0;for_exp<=exp_tmp2.width-1+exp_bit;for_exp++)
				{
					ip_link = new Link(string.Format("ip_{0}", for_exp), work_module);
					sq_link = new Link(string.Format("sq_{0}", for_exp), work_module);
					if(for_exp!=exp_tmp2.width-1+exp_bit)
					{
						work_module.mmul_sq(sq_link, square_link, pow_work_size, coder_ln);
					}
					exp_neg_bit = for_exp-exp_bit;
					if(exp_neg_bit>=0)
					{
						if(square_link==null)
						{
							return false;
						}
						if(for_exp==0)
						{
							work_module.mpx(ip_link, exp_tmp2, exp_neg_bit, square_link, const_link);
						}
						else
						{
							ipt_link = new Link(string.Format("ipt_{0}", for_exp), work_module);
							work_module.mmul(ipt_link, int_link, square_link, pow_work_size, coder_ln);
							work_module.mpx(ip_link, exp_tmp2, exp_neg_bit, ipt_link, int_link);
						}
					}
					int_link = ip_link;
					square_link = sq_link;
					// Step 0 records the first product and the first square, and step 1 records
					// the second product; later steps record nothing.
					switch(for_exp)
					{
					case 0: work_module.let(chk1, int_link); work_module.let(chk, sq_link); break;
					case 1: work_module.let(chk2, int_link); break;
					}
				}
				frac_link = new Link("frac1", work_module);
				frac_link.man.set_prop(true, 0, 0, 1);
				frac_link.exp = null;
				root_link = in_link;
				for(exp_neg_bit=-1;exp_neg_bit>=exp_bit;exp_neg_bit--)
				{
					fp_link = new Link(string.Format("fp_{0}",-exp_neg_bit), work_module);
					rt_link = new Link(string.Format("rt_{0}",-exp_neg_bit), work_module);
					work_module.sqrt(rt_link, root_link, pow_work_size, coder_ln);
					frac_bit = exp_neg_bit-exp_bit;
					if(frac_bit<exp_tmp2.width)
					{
						if(exp_neg_bit==-1)
						{
							work_module.mpx(fp_link, exp_tmp2, frac_bit, rt_link, frac_link);
						}
						else
						{
							fpt_link = new Link(string.Format("fpt_{0}",-exp_neg_bit), work_module);
							work_module.mmul(fpt_link, frac_link, rt_link, pow_work_size, coder_ln);
							work_module.mpx(fp_link, exp_tmp2, frac_bit, fpt_link, frac_link);
						}
					}
					frac_link = fp_link;
					root_link = rt_link;
				}
				// After the integer loop, the fourth check output holds the finished integer
				// product, before any fractional or reciprocal step.
				work_module.let(chk3, int_link);
				if(signal == null)
				{
					if(int_link!=null && frac_link!=null)
					{
						work_module.mmul(out_link, int_link, frac_link, coder_ln);
					}
					else if(int_link!=null)
					{
						work_module.let(out_link, int_link);
					}
					else if(frac_link!=null)
					{
						work_module.let(out_link, frac_link);
					}
					else
					{
						out_link.man.set_prop(0, 0, 1);
						out_link.exp = null;
					}
				}
				else
				{
					res_link = null;
					if(int_link!=null && frac_link!=null)
					{
						res_link = new Link("res", work_module);
						work_module.mmul(res_link, int_link, frac_link, coder_ln);
					}
					else if(int_link!=null)
					{
						res_link = int_link;
					}
					else if(frac_link!=null)
					{
						res_link = frac_link;
					}
					else
					{
						res_link.man.set_prop(0, 0, 1);
						res_link.exp = null;
					}
					inv_link = new Link("res_inv", work_module);
					const_link = new Link("const_1", work_module);
					const_link.man.set_prop(true, 0, 0, 1);
					if(res_link.of == null && res_link.uf == null)
					{
						inv_nz_link = inv_link;
					}
					else
					{
						inv_nz_link = new Link("res_inv_nz", work_module);
					}
					work_module.mdiv_ps(inv_nz_link, null, const_link, res_link);
					if(res_link.of != null || res_link.uf != null)
					{
						const_link = new Link("const_0", work_module);
						const_link.man.set_prop(true, 0, 0, 0);
						work_module.mpx(inv_link, work_module.mod_wire(work_module.over(res_link)), const_link, inv_nz_link);
						if(inv_nz_link.exp != null)
						{
							inv_link.exp = work_module.new_wire(inv_link.name+"_exp");
							work_module.let(inv_link.exp, work_module.mod_wire(inv_nz_link.exp));
						}
					}
					Wire zero_res = work_module.zero(res_link.man);
					if (eiviron.nan_wire)
					{
						inv_link.nan = work_module.new_wire(inv_link.name + "_nan");
						work_module.or_flag(inv_link.nan, zero_res, false, res_link.nan, false);
					}
					else
					{
						inv_link.of = work_module.new_wire(inv_link.name + "_of");
						inv_link.uf = work_module.new_wire(inv_link.name + "_uf");
						work_module.or_flag(inv_link.of, zero_res, false, res_link.nan, false);
						work_module.let(inv_link.uf, work_module.mod_wire(inv_link.of));
					}
					work_module.mpx(out_link, work_module.mod_wire(signal), inv_link, res_link);
				}
			}
			work_module.set_outlink(func.outports[0].link, out_link, list);
			work_module.set_outlink(func.outports[1].link, chk, list);
			work_module.set_outlink(func.outports[2].link, chk1, list);
			work_module.set_outlink(func.outports[3].link, chk2, list);
			work_module.set_outlink(func.outports[4].link, chk3, list);
			out_link.specified = true;
			chk.specified = true;
			chk1.specified = true;
			chk2.specified = true;
			chk3.specified = true;
			func.done = true;
			func.outports[0].link.specified = true;
			func.outports[1].link.specified = true;
			func.outports[2].link.specified = true;
			func.outports[3].link.specified = true;
			func.outports[4].link.specified = true;
			work_module.finish();
			return true;
		}

		/// <summary>
		/// Delegates to Module.norm, passing the second input's bias, cast to int, as a constant
		/// parameter.
		/// </summary>
		public static bool norm_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			if(!io_check(func, 2, 1, list, eiviron, coder_errors))
			{
				return false;
			}
			int coder_ln = func.ln;
			module.norm(func.outports[0].link, func.inports[0].link, (int)(func.inports[1].link.man.bias), coder_ln);
			func.done = true;
			func.outports[0].link.specified = true;
			return true;
		}

		/// <summary>
		/// Coder of a procedure's func: once its inputs are specified, its module is made under the
		/// given one, and the coders of its funcs run pass after pass until a pass does no more.
		/// Funcs still not done then are reported.
		/// </summary>
		public static bool fd_coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			Module work_module;
			bool again;

			if(!io_check(func, list, eiviron, coder_errors))
			{
				return false;
			}
			work_module = new Module(func.name, module, list, eiviron, coder_errors, func.ln);
			func.module = work_module;
			func.module_made = true;
			// A pass that codes nothing ends the loop. Funcs whose inputs were specified during a
			// pass get their turn on the next one.
			do
			{
				again = false;
				foreach(Func f in func.funcs)
				{
					if(!f.done && f.coder(work_module, f, list, eiviron, coder_errors))
					{
						again = true;
					}
				}
			} while(again);
			// Funcs still not done have inputs that never became specified, and each one is
			// reported with its own line.
			foreach(Func f in func.funcs)
			{
				if(!f.done)
				{
					coder_errors.Add(f.ln, string.Format("function({0}) not coded in func({1})", f.name, func.name));
				}
			}
			// finish runs and true is returned even when some funcs stayed uncoded, so the errors
			// are reported without stalling the outer passes.
			work_module.finish();
			func.done = true;
			return true;
		}

		/// <summary>
		/// Readiness test shared by most coders. It returns false silently when the func is done or
		/// when one of the first in_cnt input links is not yet specified, which just means a later
		/// pass should try again. Too few ports, a null port or link, and an unconnected output are
		/// recorded in coder_errors on every call that meets them. Ports beyond the counts are not
		/// examined.
		/// </summary>
		public static bool io_check(Func func, int in_cnt, int out_cnt, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			int i, j;
			bool in_flag, out_flag;

			if(func.done)
			{
				return false;
			}
			in_flag = true;
			out_flag = true;
			// With too few ports the per-port loop is skipped, so indexing stays in range.
			if(in_cnt > func.inports.Count)
			{
				coder_errors.Add(func.ln, string.Format("inports count({0}) > func->inports->Count({1})", in_cnt, func.inports.Count));
				in_flag = false;
			}
			if(in_flag)
			{
				for(i=0;i<in_cnt;i++)
				{
					if (func.inports[i] == null)
					{
						coder_errors.Add(func.ln, string.Format("inport({0}) is null", i));
						in_flag = false;
					}
					else if(func.inports[i].link == null)
					{
						coder_errors.Add(func.ln, string.Format("link of inport({0}) is null", i));
						in_flag = false;
					}
					else if(!func.inports[i].link.specified)
					{
						// An unspecified input is not an error, only a reason to wait, so nothing
						// is recorded here.
						in_flag = false;
					}
				}
			}
			// Outputs need a link but not a specified one, since the coder is the one that
			// specifies it.
			if(out_cnt > func.outports.Count)
			{
				coder_errors.Add(func.ln, string.Format("outport count({0}) > func->outports->Count({1})", out_cnt, func.outports.Count));
				out_flag = false;
			}
			if(out_flag)
			{
				for(j=0;j<out_cnt;j++)
				{
					if (func.outports[j] == null || func.outports[j].link == null)
					{
						coder_errors.Add(func.ln, string.Format("outlink({0}) not connected", j));
						out_flag = false;
					}
				}
			}

			if (in_flag && out_flag)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// The same test applied to every port the func has, as used by fd_coder, whose port count
		/// depends on the procedure.
		/// </summary>
		public static bool io_check(Func func, IndentedList list, Eiviron eiviron, Errors coder_errors)
		{
			int i, j;
			bool in_flag, out_flag;

			if(func.done)
			{
				return false;
			}
			in_flag = true;
			out_flag = true;
			int in_cnt = func.inports.Count;
			for(i=0;i<in_cnt;i++)
			{
				if (func.inports[i] == null)
				{
					coder_errors.Add(func.ln, string.Format("inport({0}) is nullptr", i));
					in_flag = false;
				}
				else if(func.inports[i].link == null)
				{
					coder_errors.Add(func.ln, string.Format("link of inport({0}) is null", i));
					in_flag = false;
				}
				else if(!func.inports[i].link.specified)
				{
					in_flag = false;
				}
			}
			int out_cnt = func.outports.Count;
			for(j=0;j<out_cnt;j++)
			{
				if (func.outports[j] == null || func.outports[j].link == null)
				{
					coder_errors.Add(func.ln, string.Format("outlink({0}) not connected", j));
					out_flag = false;
				}
			}

			if (in_flag && out_flag)
			{
				return true;
			}
			else
			{
				return false;
			}
		}
	}
}
