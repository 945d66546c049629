/*
 * Builds subtraction, multiplexer and concatenation nodes in the module's netlist. Values are
 * carried either as Links (mantissa, exponent, and overflow, underflow and NaN flag wires) or as
 * single ModWires. The Link subtractions align the exponents by shifting one mantissa, pick the
 * result exponent, and leave the mantissa arithmetic to add_sub; they then derive the flag wires
 * and, if enabled, a NaN wire. The multiplexers turn a constant or statically decided selector
 * into a plain let, and otherwise emit an MPX node whose range and guaranteed bits are merged from
 * both inputs after unify has normalised them. The concatenations emit CONCAT nodes and bound the
 * result from the upper part widened by the lower part's width. Problems are written as text lines
 * to _list; nothing is thrown.
 */
using System;
using System.Runtime.InteropServices;

namespace BELVIFEN {
	public partial class Module {
		//< Arithmetic Operation wih Node Manipulation
		public Link sub(String name, Link in1, Link in2) {
			// Subtracts in2 from in1 as exponent/mantissa pairs. With equal exponents the
			// mantissas are subtracted directly; otherwise the certain flags choose the branch.
			// Two certain operands are aligned by shifting the larger-exponent mantissa left and
			// keeping the smaller exponent. Two uncertain operands are aligned by shifting the
			// smaller-exponent mantissa right and keeping the larger one. A mixed pair always
			// aligns to the certain operand's exponent.
			Link left = null;
			OrNodes orness;
			Wire dexp1, dexp2, adj1, adj1s, adj2, adj2s;

			left = new Link(name, this);
			adj1 = adj1s = adj2 = adj2s = dexp1 = dexp2 = null;
			orness = null;
			// Wire.eq covers the case where no shift is needed; the shared exponent is copied from
			// in1.
			if (Wire.eq(in1.exp, in2.exp)) {// exponent values are identical
				sub(left.man, mod_wire(in1.man), mod_wire(in2.man));
				if (in1.exp != null) {
					// An exponent wire with zero width and zero bias is treated like an absent
					// one, so left.exp stays null and the result carries no exponent.
					if (in1.exp.width != 0 || in1.exp.bias != 0) {
						left.exp = new Wire(left.name + "_exp", this);
						let(left.exp, mod_wire(in1.exp));
					}
				}
			} else if (in1.certain && in2.certain) {
				// Null exponents count as 0, and ranges are compared rather than values. For
				// example, in1.exp in 3..5 and in2.exp in 0..2 gives 3 >= 2, so in1 always has the
				// larger exponent and dexp1 lies in 1..5.
				if (((in1.exp != null) ? in1.exp.s_min : 0) >= ((in2.exp != null) ? in2.exp.s_max : 0)) {
					//< in1.exp >= in2.exp
					dexp1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					// Shifting in1's mantissa left by dexp1 rescales it to in2's exponent, so the
					// subtraction below happens at the smaller exponent.
					adj1 = shift_left("adj1", "1", simple(in1.man), dexp1);
					sub(left.man, mod_wire(adj1), mod_wire(in2.man));//< man
					if (in2.exp != null) {//< exp
						if (in2.exp.width != 0 || in2.exp.bias != 0) {
							// The result exponent takes the certain flag true plus in2's exponent
							// range and bias.
							left.exp = new Wire(name + "_exp", true, in2.exp.minimum, in2.exp.maximum, in2.exp.bias, this);
							let(left.exp, mod_wire(in2.exp));
						}
					}
				} else if (((in2.exp != null) ? in2.exp.s_min : 0) >= ((in1.exp != null) ? in1.exp.s_max : 0)) {
					//< in1.exp < in2.exp
					dexp2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					adj2 = shift_left("adj2", "2", simple(in2.man), dexp2);
					sub(left.man, mod_wire(in1.man), mod_wire(adj2));//< man
					if (in1.exp != null) {//< exp
						if (in1.exp.width != 0 || in1.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", true, in1.exp.minimum, in1.exp.maximum, in1.exp.bias, this);
							let(left.exp, mod_wire(in1.exp));
						}
					}
				} else {
					// The exponent ranges overlap (e.g. 0..3 against 2..5), so both differences
					// and both shifted mantissas are built. if_sgn then picks each operand by the
					// sign of its own difference.
					dexp1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					adj1 = shift_left("adj1", "1", simple(in1.man), dexp1);
					dexp2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					adj2 = shift_left("adj2", "2", simple(in2.man), dexp2);
					adj1s = if_sgn("adj1s", dexp1, in1.man, adj1);
					adj2s = if_sgn("adj2s", dexp2, in2.man, adj2);
					sub(left.man, mod_wire(adj1s), mod_wire(adj2s));
					left.exp = new Wire(name + "_exp", this);
					// The result exponent is likewise chosen by the sign of dexp2, between in2's
					// and in1's exponent.
					if_sgn(left.exp, dexp2, in2.exp, in1.exp);
				}
			} else if ((!in1.certain) && (!in2.certain)) {
				// For uncertain operands this test compares in1's smallest exponent with in2's
				// largest. dexp1 here is in2.exp minus in1.exp, and in1's mantissa moves right so
				// the result keeps in2's exponent.
				if (((in1.exp != null) ? in1.exp.s_min : 0) <= ((in2.exp != null) ? in2.exp.s_max : 0)) {//< in1.exp <= in2.exp
					dexp1 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					// A right shift can drop low mantissa bits of in1; nothing here records them.
					adj1 = shift_right("adj1", "1", simple(in1.man), dexp1);
					sub(left.man, mod_wire(adj1), mod_wire(in2.man));//< man
					if (in2.exp != null) {//< exp
						if (in2.exp.width != 0 || in2.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", this);
							let(left.exp, mod_wire(in2.exp));
						}
					}
				} else if (((in2.exp != null) ? in2.exp.s_min : 0) <= ((in1.exp != null) ? in1.exp.s_max : 0)) {//< in1.exp > in2.exp
					dexp2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					adj2 = shift_right("adj2", "2", simple(in2.man), dexp2);
					sub(left.man, mod_wire(in1.man), mod_wire(adj2));//< man
					if (in1.exp != null) {//< exp
						if (in1.exp.width != 0 || in1.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", this);
							let(left.exp, mod_wire(in1.exp));
						}
					}
				} else {
					// Overlapping ranges again: both right shifts are built and if_sgn selects.
					// adj1s is chosen by dexp2 and adj2s by dexp1, the opposite pairing from the
					// certain case.
					dexp1 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					adj1 = shift_right("adj1", "1", simple(in1.man), dexp1);
					dexp2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					adj2 = shift_right("adj2", "2", simple(in2.man), dexp2);
					adj1s = if_sgn("adj1s", dexp2, adj1, in1.man);
					adj2s = if_sgn("adj2s", dexp1, adj2, in2.man);
					sub(left.man, mod_wire(adj1s), mod_wire(adj2s));
					left.exp = new Wire(name + "_exp", this);
					if_sgn(left.exp, dexp2, in1.exp, in2.exp);
				}
			} else if ((in1.certain) && (!in2.certain)) {//< in1 is certain
				// Only in2's mantissa is shifted, left by in2.exp minus in1.exp; the certain
				// operand keeps its mantissa and exponent unchanged.
				dexp2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
				adj2 = shift_left("adj2", "2", simple(in2.man), dexp2);
				sub(left.man, mod_wire(in1.man), mod_wire(adj2));//< man
				if (in1.exp != null) {//< exp
					if (in1.exp.width != 0 || in1.exp.bias != 0) {
						left.exp = new Wire(name + "_exp", this);
						let(left.exp, mod_wire(in1.exp));
					}
				}
			} else if ((!in1.certain) && (in2.certain)) {//< in2 is certain
				// Mirror of the previous case: in1's mantissa is shifted left by in1.exp minus
				// in2.exp and in2's exponent is kept.
				dexp1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
				adj1 = shift_left("adj1", "1", simple(in1.man), dexp1);
				sub(left.man, mod_wire(adj1), mod_wire(in2.man));//< man
				if (in2.exp != null) {//< exp
					if (in2.exp.width != 0 || in2.exp.bias != 0) {
						left.exp = new Wire(name + "_exp", this);
						let(left.exp, mod_wire(in2.exp));
					}
				}
			}
			//< of
			if ((in1.of != null && (in1.of.width != 0 || in1.of.bias != 0)) ||
			(in2.uf != null && (in2.uf.width != 0 || in2.uf.bias != 0))) {
				// Overflow of in1 - in2 comes from in1's overflow or in2's underflow. If either
				// source flag's range excludes zero (s_max < 0 or s_min > 0), the flag is surely
				// set and left.of becomes a certain wire with range 0..0 and bias 1. Otherwise
				// left.of is a 0..1 wire driven by whichever flag is present, or by their OR.
				if ((in1.of != null && (in1.of.s_max < 0 || in1.of.s_min > 0)) ||
				(in2.uf != null && (in2.uf.s_max < 0 || in2.uf.s_min > 0))) {
					left.of = new Wire(left.name + "_of", true, 0, 0, 1, this);
				} else {
					left.of = new Wire(left.name + "_of", true, 0, 1, 0, this);
					// A flag with zero width and zero bias counts as absent, so only the other
					// flag is copied.
					if (in1.of == null || ((in1.of.width == 0 && in1.of.bias == 0))) {
						let(left.of, mod_wire(in2.uf));
					} else if (in2.uf == null || ((in2.uf.width == 0 && in2.uf.bias == 0))) {
						let(left.of, mod_wire(in1.of));
					} else {
						or(left.of, in1.of, in2.uf);
					}
				}
			}
			//< uf
			if ((in1.uf != null && (in1.uf.width != 0 || in1.uf.bias != 0)) ||
			(in2.of != null && (in2.of.width != 0 || in2.of.bias != 0))) {
				// Underflow repeats the overflow rules, taking in1's underflow and in2's overflow
				// as sources.
				if ((in1.uf != null && (in1.uf.s_max < 0 || in1.uf.s_min > 0)) ||
				(in2.of != null && (in2.of.s_max < 0 || in2.of.s_min > 0))) {
					left.uf = new Wire(left.name + "_uf", true, 0, 0, 1, this);
				} else {
					left.uf = new Wire(left.name + "_uf", true, 0, 1, 0, this);
					if (in1.uf == null || (in1.uf.width == 0 && in1.uf.bias == 0)) {
						let(left.uf, mod_wire(in2.of));
					} else if (in2.of == null || (in2.of.width == 0 && in2.of.bias == 0)) {
						let(left.uf, mod_wire(in1.uf));
					} else {
						or(left.uf, in1.uf, in2.of);
					}
				}
			}
			// When the environment enables NaN wires, the result's NaN is the OR of both input
			// NaNs and the new overflow and underflow flags. left.of and left.uf are still null
			// here if neither of their sources existed.
			if (_eiviron.nan_wire) {
				orness = new OrNodes();
				orness.Add(in1.nan);
				orness.Add(in2.nan);
				orness.Add(left.of, left.uf);
				left.nan = ors(left.name + "_nan", orness);
			}
			return left;
		}

		/// <summary>
		/// Mantissa-level subtraction into an existing wire: add_sub receives false for right1 and
		/// true for right2.
		/// </summary>
		public void sub(Wire left, ModWire right1, ModWire right2) {
			add_sub(left, right1, false, right2, true);
		}
		/// <summary>
		/// Same call, but add_sub creates and returns a new wire named name; sub(Link) uses this
		/// form for dexp1 and dexp2.
		/// </summary>
		public Wire sub(String name, ModWire right1, ModWire right2) {
			Wire left = add_sub(name, right1, false, right2, true);
			return left;
		}
		//> Arithmetic Operation
		public Link neg_sub(String name, Link in1, Link in2) {
			// Follows sub step for step, with the same exponent alignment and result-exponent
			// choice. The mantissa goes through neg_sub, which passes true for both operands to
			// add_sub. The flag wiring differs: overflow is built from both inputs' underflows,
			// and underflow from both overflows.
			Link left = null;
			OrNodes orns;
			Wire dexp1, dexp2, adj1, adj1s, adj2, adj2s;

			left = new Link(name, this);
			adj1 = adj1s = adj2 = adj2s = dexp1 = dexp2 = null;
			orns = null;
			if (Wire.eq(in1.exp, in2.exp)) {// exponent values are identical
				neg_sub(left.man, mod_wire(in1.man), mod_wire(in2.man));
				if (in1.exp != null) {
					if (in1.exp.width != 0 || in1.exp.bias != 0) {
						left.exp = new Wire(left.name + "_exp", this);
						let(left.exp, mod_wire(in1.exp));
					}
				}
			} else if (in1.certain && in2.certain) {
				if (((in1.exp != null) ? in1.exp.s_min : 0) >= ((in2.exp != null) ? in2.exp.s_max : 0)) {
					//< in1.exp >= in2.exp
					dexp1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					adj1 = shift_left("adj1", "1", simple(in1.man), dexp1);
					neg_sub(left.man, mod_wire(adj1), mod_wire(in2.man));//< man
					if (in2.exp != null) {//< exp
						if (in2.exp.width != 0 || in2.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", true, in2.exp.minimum, in2.exp.maximum, in2.exp.bias, this);
							let(left.exp, mod_wire(in2.exp));
						}
					}
				} else if (((in2.exp != null) ? in2.exp.s_min : 0) >= ((in1.exp != null) ? in1.exp.s_max : 0)) {
					//< in1.exp < in2.exp
					dexp2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					adj2 = shift_left("adj2", "2", simple(in2.man), dexp2);
					neg_sub(left.man, mod_wire(in1.man), mod_wire(adj2));//< man
					if (in1.exp != null) {//< exp
						if (in1.exp.width != 0 || in1.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", true, in1.exp.minimum, in1.exp.maximum, in1.exp.bias, this);
							let(left.exp, mod_wire(in1.exp));
						}
					}
				} else {
					// As in sub, the overlapping-range case builds both left-shift alignments and
					// selects between them by sign.
					dexp1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					adj1 = shift_left("adj1", "1", simple(in1.man), dexp1);
					dexp2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					adj2 = shift_left("adj2", "2", simple(in2.man), dexp2);
					adj1s = if_sgn("adj1s", dexp1, in1.man, adj1);
					adj2s = if_sgn("adj2s", dexp2, in2.man, adj2);
					neg_sub(left.man, mod_wire(adj1s), mod_wire(adj2s));//< man
					left.exp = new Wire(name + "_exp", this);
					if_sgn(left.exp, dexp2, in2.exp, in1.exp);
				}
			} else if ((!in1.certain) && (!in2.certain)) {
				if (((in1.exp != null) ? in1.exp.s_min : 0) <= ((in2.exp != null) ? in2.exp.s_max : 0)) {
					//< in1.exp <= in2.exp
					dexp1 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					adj1 = shift_right("adj1", "1", simple(in1.man), dexp1);
					neg_sub(left.man, mod_wire(adj1), mod_wire(in2.man));//< man
					if (in2.exp != null) {//< exp
						if (in2.exp.width != 0 || in2.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", this);
							let(left.exp, mod_wire(in2.exp));
						}
					}
				} else if (((in2.exp != null) ? in2.exp.s_min : 0) <= ((in1.exp != null) ? in1.exp.s_max : 0)) {
					//< in1.exp > in2.exp
					dexp2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					adj2 = shift_right("adj2", "2", simple(in2.man), dexp2);
					neg_sub(left.man, mod_wire(in1.man), mod_wire(adj2));//< man
					if (in1.exp != null) {//< exp
						if (in1.exp.width != 0 || in1.exp.bias != 0) {
							left.exp = new Wire(name + "_exp", this);
							let(left.exp, mod_wire(in1.exp));
						}
					}
				} else {
					// Same right-shift pairing as the uncertain overlap in sub, with neg_sub on
					// the mantissas.
					dexp1 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					adj1 = shift_right("adj1", "1", simple(in1.man), dexp1);
					dexp2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					adj2 = shift_right("adj2", "2", simple(in2.man), dexp2);
					adj1s = if_sgn("adj1s", dexp2, adj1, in1.man);
					adj2s = if_sgn("adj2s", dexp1, adj2, in2.man);
					neg_sub(left.man, mod_wire(adj1s), mod_wire(adj2s));
					left.exp = new Wire(name + "_exp", this);
					if_sgn(left.exp, dexp2, in1.exp, in2.exp);
				}
			} else if ((in1.certain) && (!in2.certain)) {//< in1 is certain
				dexp2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
				adj2 = shift_left("adj2", "2", simple(in2.man), dexp2);
				neg_sub(left.man, mod_wire(in1.man), mod_wire(adj2));//< man
				if (in1.exp != null) {//< exp
					if (in1.exp.width != 0 || in1.exp.bias != 0) {
						left.exp = new Wire(name + "_exp", this);
						let(left.exp, mod_wire(in1.exp));
					}
				}
			} else if ((!in1.certain) && (in2.certain)) {//< in2 is certain
				dexp1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
				adj1 = shift_left("adj1", "1", simple(in1.man), dexp1);
				neg_sub(left.man, mod_wire(adj1), mod_wire(in2.man));//< man
				if (in2.exp != null) {//< exp
					if (in2.exp.width != 0 || in2.exp.bias != 0) {
						left.exp = new Wire(name + "_exp", this);
						let(left.exp, mod_wire(in2.exp));
					}
				}
			}
			//< of
			if ((in1.uf != null && (in1.uf.width != 0 || in1.uf.bias != 0)) ||
			(in2.uf != null && (in2.uf.width != 0 || in2.uf.bias != 0))) {
				// Both sources for the overflow are underflow flags here; a surely-set one forces
				// left.of to the certain constant with range 0..0 and bias 1.
				if ((in1.uf != null && (in1.uf.s_max < 0 || in1.uf.s_min > 0)) ||
				(in2.uf != null && (in2.uf.s_max < 0 || in2.uf.s_min > 0))) {
					left.of = new Wire(left.name + "_of", true, 0, 0, 1, this);
				} else {
					left.of = new Wire(left.name + "_of", true, 0, 1, 0, this);
					if (in1.uf == null || ((in1.uf.width == 0 && in1.uf.bias == 0))) {
						let(left.of, mod_wire(in2.uf));
					} else if (in2.uf == null || ((in2.uf.width == 0 && in2.uf.bias == 0))) {
						let(left.of, mod_wire(in1.uf));
					} else {
						or(left.of, in1.uf, in2.uf);
					}
				}
			}
			//< uf
			if ((in1.of != null && (in1.of.width != 0 || in1.of.bias != 0)) ||
			(in2.of != null && (in2.of.width != 0 || in2.of.bias != 0))) {
				// Underflow is built from in1.of and in2.of, using the same absent, constant and
				// OR rules.
				if ((in1.of != null && (in1.of.s_max < 0 || in1.of.s_min > 0)) ||
				(in2.of != null && (in2.of.s_max < 0 || in2.of.s_min > 0))) {
					left.uf = new Wire(left.name + "_uf", true, 0, 0, 1, this);
				} else {
					left.uf = new Wire(left.name + "_uf", true, 0, 1, 0, this);
					if (in1.of == null || (in1.of.width == 0 && in1.of.bias == 0)) {
						let(left.uf, mod_wire(in2.of));
					} else if (in2.of == null || (in2.of.width == 0 && in2.of.bias == 0)) {
						let(left.uf, mod_wire(in1.of));
					} else {
						or(left.uf, in1.of, in2.of);
					}
				}
			}
			if (_eiviron.nan_wire) {
				orns = new OrNodes();
				orns.Add(in1.nan);
				orns.Add(in2.nan);
				orns.Add(left.of, left.uf);
				left.nan = ors(left.name + "_nan", orns);
			}
			return left;
		}

		/// <summary>
		/// Passes true for both operands, whereas sub passes false for right1.
		/// </summary>
		public void neg_sub(Wire left, ModWire right1, ModWire right2) {
			add_sub(left, right1, true, right2, true);
		}
		public Wire neg_sub(String name, ModWire right1, ModWire right2) {
			Wire left = add_sub(name, right1, true, right2, true);
			return left;
		}
		/// <summary>
		/// Normalises a ModWire before it becomes a node input. Null becomes a certain constant 0.
		/// A ModWire with no wire, or whose wire has zero bias, is returned as it is. A zero-width
		/// wire yields a constant ModWire of mw.bias with mw's certain flag. Any other input is
		/// rebuilt on dup(mw) with its wire replaced by simple(mw.wire) and its values recomputed.
		/// </summary>
		public ModWire unify(ModWire mw) {
			ModWire left;
			ModWire dup_mw = null;
			if (mw == null) {
				left = mod_wire(0, true);
			} else if (mw.wire == null || mw.wire.bias == 0) {
				left = mw;
			} else if (mw.wire.width == 0) {
				left = mod_wire(mw.bias, mw.certain);
			} else {
				// A nonzero link_counter means mw is already referenced; this is only logged, and
				// the rewrite still goes ahead.
				if (mw.link_counter != 0) {
					_list.Add(String.Format("*** error(unify): mw({0}) already reffered", mw));
				}
				dup_mw = dup(mw);
				dup_mw.wire = simple(mw.wire);
				dup_mw.set_wire_values();
				left = dup_mw;
			}
			return left;
		}
		//> Arithmetic Operation wih Bias Manipulation

		public Wire mpx(String name, ModWire sel, ModWire right1, ModWire right2) {
			// Two-input multiplexer returning a new wire: right1 when sel is set, right2 when it
			// is clear.
			Wire left;
			ModWire unified_right1 = null;
			ModWire unified_right2 = null;

			// Both inputs are unified and duplicated before any branch, so every path, including
			// the constant-selector ones, lets from these copies.
			unified_right1 = dup(unify(right1));
			unified_right2 = dup(unify(right2));
			// sel.never and sel.ever test, with the environment's noise_bits, whether the selector
			// is provably always 0 or always 1. In either case no MPX node is emitted.
			if ((sel == null) || (sel == null) || sel.never(_eiviron.noise_bits, _list)) {
				left = let(name, unified_right2);
			} else if (((sel != null) && sel.ever(_eiviron.noise_bits, _list))) {
				left = let(name, unified_right1);
			} else if (sel.wire == null) {
				if (sel.value != 0) {
					left = let(name, unified_right1);
				} else {
					left = let(name, unified_right2);
				}
			} else if (sel.wire.width == 0) {
				if (sel.bias != 0) {
					left = let(name, unified_right1);
				} else {
					left = let(name, unified_right2);
				}
			} else {
				// The selector should be one bit wide; a wider one is only reported to _list, and
				// the node is still built.
				if (sel.mod_width != 1) {
					_list.Add(String.Format("*** error(mpx): width of sel({0}) = {1} != 1", sel.fstr(_list), sel.mod_width));
				}
				long minimum1, maximum1;
				long minimum2, maximum2;
				long min, max;
				// A constant input contributes its value as both bounds. The result range is the
				// union of both inputs, e.g. inputs 0..3 and -2..1 give min -2 and max 3.
				minimum1 = ((unified_right1.wire == null) ? unified_right1.value : unified_right1.minimum);
				maximum1 = ((unified_right1.wire == null) ? unified_right1.value : unified_right1.maximum);
				minimum2 = ((unified_right2.wire == null) ? unified_right2.value : unified_right2.minimum);
				maximum2 = ((unified_right2.wire == null) ? unified_right2.value : unified_right2.maximum);
				bool u1 = unified_right1.certain;
				bool u2 = unified_right2.certain;
				if (maximum1 > maximum2) {
					max = maximum1;
				} else {
					max = maximum2;
				}
				if (minimum1 < minimum2) {
					min = minimum1;
				} else {
					min = minimum2;
				}
				// The new wire is certain only when both inputs are certain; its bias is always 0.
				if (u1 && u2) {
					left = new_wire(name, true, min, max, 0);
				} else {
					left = new_wire(name, false, min, max, 0);
				}
				if (u1 && u2) {
					int g1, g2;
					if (unified_right1.wire == null) {
						g1 = 0;
					} else {
						// g1 is right1's guaranteed bits minus its wire width, adjusted by
						// lg_right and st_right; a constant input counts as 0.
						g1 = unified_right1.wire.guaranteed_bits - unified_right1.wire.width
					- unified_right1.lg_right + unified_right1.st_right;
					}
					if (unified_right2.wire == null) {
						g2 = 0;
					} else {
						g2 = unified_right2.wire.guaranteed_bits - unified_right2.wire.width
					- unified_right2.lg_right + unified_right2.st_right;
					}
					int g;
					if (g1 > g2) {
						g = g1;
					} else {
						g = g2;
					}
					// The larger margin is added back to the result width. For example, g1 = 6 - 8
					// - 0 + 0 = -2 and a constant right2 with g2 = 0 give g = 0, so
					// guaranteed_bits equals left.width.
					left.guaranteed_bits = left.width + g;
				}
				// The node takes the original sel but the unified copies of both data inputs.
				mod_node(Node.MPX, left, sel, unified_right1, unified_right2);
			}
			return left;
		}

		/// <summary>
		/// Multiplexes every part of two Links by one bit of sel. A null sel selects right2, and a
		/// zero-width sel is decided by its bias; in both cases the whole Link is copied with let.
		/// Otherwise the mantissa goes through the Wire-target mpx, and each other field gets its
		/// own new mpx wire.
		/// </summary>
		public void mpx(Link left, Wire sel, int bit, Link right1, Link right2) {
			if (sel == null) {
				let(left, right2);
			} else if (sel.width == 0) {
				if (sel.bias != 0) {
					let(left, right1);
				} else {
					let(left, right2);
				}
			} else {
				mpx(left.man, mod_bit(sel, bit), mod_wire(right1.man), mod_wire(right2.man));

				// A field is multiplexed when either side has it; the side lacking it is passed as
				// mod_wire of its null field.
				if ((right1 != null && right1.exp != null)
				|| (right2 != null && right2.exp != null)) {
					// mod_bit(sel, bit) is built anew for each field, so each MPX node gets its
					// own selector ModWire.
					left.exp = mpx(left.name + "_exp", mod_bit(sel, bit), mod_wire(right1.exp), mod_wire(right2.exp));
				}
				if ((right1 != null && right1.of != null)
				|| (right2 != null && right2.of != null)) {
					left.of = mpx(left.name + "_of", mod_bit(sel, bit), mod_wire(right1.of), mod_wire(right2.of));
				}
				if ((right1 != null && right1.uf != null)
				|| (right2 != null && right2.uf != null)) {
					left.uf = mpx(left.name + "_uf", mod_bit(sel, bit), mod_wire(right1.uf), mod_wire(right2.uf));
				}
				if ((right1 != null && right1.nan != null)
				|| (right2 != null && right2.nan != null)) {
					left.nan = mpx(left.name + "_nan", mod_bit(sel, bit), mod_wire(right1.nan), mod_wire(right2.nan));
				}
			}
		}
		/// <summary>
		/// Same as above with a ModWire selector, which is decided statically, as in the
		/// Wire-returning mpx, before any node is built.
		/// </summary>
		public void mpx(Link left, ModWire sel, Link right1, Link right2) {
			if (sel == null || (sel == null) || sel.never(_eiviron.noise_bits, _list)) {
				let(left, right2);
			} else if (((sel != null) && sel.ever(_eiviron.noise_bits, _list))) {
				let(left, right1);
			} else if (sel.wire == null) {
				if (sel.value != 0) {
					let(left, right1);
				} else {
					let(left, right2);
				}
			} else if (sel.wire.width == 0) {
				if (sel.bias != 0) {
					let(left, right1);
				} else {
					let(left, right2);
				}
			} else {
				if (sel.mod_width != 1) {
					_list.Add(String.Format("*** error(mpx): width of sel({0}) = {1} != 1", sel.fstr(_list), sel.mod_width));
				}
				mpx(left.man, sel, mod_wire(right1.man), mod_wire(right2.man));
				if ((right1 != null && right1.exp != null)
				|| (right2 != null && right2.exp != null)) {
					// Each field's mpx receives dup(sel), while the mantissa mpx above was given
					// sel itself.
					left.exp = mpx(left.name + "_exp", dup(sel), mod_wire(right1.exp), mod_wire(right2.exp));
				}
				if ((right1 != null && right1.of != null)
				|| (right2 != null && right2.of != null)) {
					left.of = mpx(left.name + "_of", dup(sel), mod_wire(right1.of), mod_wire(right2.of));
				}
				if ((right1 != null && right1.uf != null)
				|| (right2 != null && right2.uf != null)) {
					left.uf = mpx(left.name + "_uf", dup(sel), mod_wire(right1.uf), mod_wire(right2.uf));
				}
				if ((right1 != null && right1.nan != null)
				|| (right2 != null && right2.nan != null)) {
					left.nan = mpx(left.name + "_nan", dup(sel), mod_wire(right1.nan), mod_wire(right2.nan));
				}
			}
		}
		/// <summary>
		/// Fills a caller-supplied wire using the same decisions as the Wire-returning mpx. The
		/// range and certain flag are written into left with set_prop instead of creating a new
		/// wire.
		/// </summary>
		public void mpx(Wire left, ModWire sel, ModWire right1, ModWire right2) {// left is specified
			ModWire unified_right1 = null;
			ModWire unified_right2 = null;

			unified_right1 = dup(unify(right1));
			unified_right2 = dup(unify(right2));
			if ((sel == null) || sel.never(_eiviron.noise_bits, _list)) {
				let(left, unified_right2);
			} else if (sel.ever(_eiviron.noise_bits, _list)) {
				let(left, unified_right1);
			} else if (sel.wire == null) {
				if (sel.value != 0) {
					let(left, unified_right1);
				} else {
					let(left, unified_right2);
				}
			} else if (sel.wire.width == 0) {
				if (sel.bias != 0) {
					let(left, unified_right1);
				} else {
					let(left, unified_right2);
				}
			} else {
				if (sel.mod_width != 1) {
					_list.Add(String.Format("*** error(mpx): width of sel({0}) = {1} != 1", sel.fstr(_list), sel.mod_width));
				}
				long minimum1, maximum1;
				long minimum2, maximum2;
				long min, max;
				minimum1 = ((unified_right1.wire == null) ? unified_right1.value : unified_right1.minimum);
				maximum1 = ((unified_right1.wire == null) ? unified_right1.value : unified_right1.maximum);
				minimum2 = ((unified_right2.wire == null) ? unified_right2.value : unified_right2.minimum);
				maximum2 = ((unified_right2.wire == null) ? unified_right2.value : unified_right2.maximum);
				if (maximum1 > maximum2) {
					max = maximum1;
				} else {
					max = maximum2;
				}
				if (minimum1 < minimum2) {
					min = minimum1;
				} else {
					min = minimum2;
				}
				if (unified_right1.certain && unified_right2.certain) {
					left.set_prop(true, min, max, 0);
				} else {
					left.set_prop(false, min, max, 0);
				}
				if (unified_right1.certain && unified_right2.certain) {
					int g1, g2;
					if (unified_right1.wire == null) {
						g1 = 0;
					} else {
						g1 = unified_right1.wire.guaranteed_bits - unified_right1.wire.width
					- unified_right1.lg_right + unified_right1.st_right;
					}
					if (unified_right2.wire == null) {
						g2 = 0;
					} else {
						g2 = unified_right2.wire.guaranteed_bits - unified_right2.wire.width
					- unified_right2.lg_right + unified_right2.st_right;
					}
					int g;
					if (g1 > g2) {
						g = g1;
					} else {
						g = g2;
					}
					left.guaranteed_bits = left.width + g;
				}
				mod_node(Node.MPX, left, sel, unified_right1, unified_right2);
			}
		}
		/// <summary>
		/// Concatenates right1 above right2, inverting the lower part with invert_not when inv is
		/// set. If right1 is null only right2 remains, negated through let_not when inv is set. If
		/// right2 is null only right1 is returned, and inv has no effect.
		/// </summary>
		public Wire concat(String name, ModWire right1, ModWire right2, [MarshalAs(UnmanagedType.U1)] bool inv) {
			Wire left;
			Wire concat_wire;
			ModWire concat_r2 = null;

			if (right1 == null && !inv) {
				left = let(name, simple(right2));
			} else if ((right1 == null && inv)) {
				left = let_not(name, simple(right2));
			} else if (right2 == null) {
				left = let(name, simple(right1));
			} else {
				concat_wire = new_wire(name);
				// invert_not is applied to dup(right2), the ModWire handed to concat, not to
				// right2 itself.
				concat_r2 = dup(right2);
				// A null duplicate is logged, and concat is still called with it.
				if (concat_r2 == null) {
					_list.Add("*** error(concat): r2 is null");
				} else if (inv) {
					concat_r2.invert_not();
				}
				concat(concat_wire, right1, concat_r2);
				left = concat_wire;
			}
			return left;
		}

		//< Logical Operation with Signal Flag Manipulation

		public Wire concat(String name, ModWire right1, ModWire right2) {
			// Concatenation without inversion; a null part reduces the result to a let of the
			// other part's simple wire.
			Wire left;
			Wire concat_wire;

			if (right1 == null) {
				left = let(name, simple(right2));
			} else if (right2 == null) {
				left = let(name, simple(right1));
			} else {
				concat_wire = new_wire(name);
				concat(concat_wire, right1, right2);
				left = concat_wire;
			}
			return left;
		}
		/// <summary>
		/// Core CONCAT builder: both parts are unified first, and a signed lower part is only
		/// reported to _list.
		/// </summary>
		public void concat(Wire left, ModWire right1, ModWire right2) {
			ModWire unified_right1 = null;
			ModWire unified_right2 = null;

			unified_right1 = unify(right1);
			unified_right2 = unify(right2);
			if (unified_right2.sd) {
				_list.Add(String.Format("*** error(concat): s2({0}) is signed", unified_right2));
			}
			mod_node(Node.CONCAT, left, unified_right1, unified_right2);
			// Bounds come from the upper part widened by the lower part's width through
			// Uty.ex_val. The maximum also adds the lower part's maximum, while the minimum adds
			// nothing, taking the lower part as 0.
			left.minimum = Uty.ex_val(unified_right1.minimum, unified_right2.mod_width, this);
			left.maximum = Uty.ex_val(unified_right1.maximum, unified_right2.mod_width, this) + unified_right2.maximum;
		}

		//> Logical Operation with Signal Flag Manipulation

		// concat bit below right1, bit becomes the LSB of left
		//   left = {right1, bit}
		public Wire concat_flag(String name, ModWire right1, Wire bit, [MarshalAs(UnmanagedType.U1)] bool inv) {
			// Appends one flag bit below right1. A null or zero-width bit becomes a constant: 1 if
			// its bias is nonzero, else 0, flipped by inv. For example, bias 5 gives 1, or 0 with
			// inv; a null bit gives 0, or 1 with inv.
			Wire left = null;
			ModWire mw = null;

			left = new_wire(name);
			if (bit == null || bit.width == 0) {
				long value = (bit == null) ? 0 : ((bit.bias != 0) ? 1 : 0);
				if (inv) {
					value = ((value == 0) ? 1 : 0);
				}
				mw = mod_wire(value, ((bit == null) ? true : bit.certain));
			} else {
				// A wider bit is reduced with set_redor, then inverted with invert_not when inv is
				// set.
				mw = mod_wire(simple(bit));
				mw.set_redor();
				if (inv) {
					mw.invert_not();
				}
			}
			// When right1 is null or a constant zero, the upper part adds nothing, so left is just
			// the flag with range 0..1, driven by a LET node.
			if ((right1 == null) || ((right1.wire == null && right1.value == 0)
			|| ((right1.wire != null && right1.wire.width == 0) && (right1.wire.bias == 0)))) {
				left.set_prop(((bit == null) ? true : bit.certain), 0, 1, 0);
				mod_node(Node.LET, left, mw);
			} else {
				// Otherwise the bounds are right1's widened by one bit through Uty.ex_val, with
				// the flag's maximum added on top.
				left.minimum = Uty.ex_val(right1.minimum, 1, this);
				left.maximum = Uty.ex_val(right1.maximum, 1, this) + mw.maximum;
				left.bias = 0;
				// The result is certain only when right1 and the bit are both certain; a null bit
				// counts as certain.
				if (right1.certain && ((bit == null) ? true : bit.certain)) {
					left.certain = true;
				} else {
					left.certain = false;
				}
				mod_node(Node.CONCAT, left, right1, mw);
			}
			return left;
		}
	}
}
