/*
 * Builds one-bit flag logic, concatenations, a pairwise FP sum and cross-module links as nodes in
 * this module's graph. The and, or, exor and let builders first sort each operand, after its
 * inversion, into constant one ("ever"), constant zero ("never") or neither. Constant outcomes are
 * folded into set_prop values or ever_flag wires, and only non-constant operands get a B_AND,
 * B_OR, B_XOR or D_LET node via mod_node. Each builder has an overload that fills a given wire and
 * one that creates a named wire, which some return as null for a constant-zero result. make_inlink
 * and set_outlink mirror a Link's man wire and optional exp, of, uf and nan wires across the
 * module edge, registering a port for each.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
	public partial class Module
	{
		/// <summary>
		/// Writes into left the value of right1 with one flag bit appended as its lowest bit. A
		/// null or zero-width bit is a constant taken from its bias. Otherwise it is simplified and
		/// reduced with set_redor.
		/// </summary>
		public void concat_flag(Wire left, ModWire right1, Wire bit, bool inv)
		{
			ModWire bit1 = null;

			// Constant path: a wire with no width carries its value only in bias.
			if (bit == null || bit.width == 0)
			{
				// Any nonzero bias counts as 1, so bias 5 gives b = 1. A null bit gives 0, which
				// inv then turns into 1.
				long b = (bit == null ? 0 : (bit.bias == 0L ? 0 : 1));
				if (inv)
				{
					b = (b == 0L ? 1 : 0);
				}
				// With no bit wire there is nothing uncertain, so certainty defaults to true.
				bit1 = mod_wire(b, bit == null ? true : bit.certain);
			}
			else
			{
				bit1 = mod_wire(simple(bit));
				// set_redor is applied before the wire is used as a flag operand, as the other
				// flag builders here also do for plain wires.
				bit1.set_redor();
				if (inv)
				{
					bit1.invert_not();
				}
			}

			// right1 counts as empty when it is null, a constant 0 with no wire, or a zero-width
			// wire with bias 0. Then left is just the bit, with range 0..1.
			if (right1 == null || (right1.wire == null && right1.value == 0L) ||
				(right1.wire != null && right1.wire.width == 0 && right1.wire.bias == 0L))
			{
				left.set_prop(bit == null ? true : bit.certain, 0L, 1L, 0L);
				mod_node((int)EnOpe.D_LET, left, bit1);
			}
			else
			{
				// The minimum assumes the appended bit is 0 and the maximum adds the bit's
				// maximum. left is certain only when both parts are.
				left.minimum = Uty.ex_val(right1.minimum, 1, this);
				left.maximum = Uty.ex_val(right1.maximum, 1, this) + bit1.maximum;
				left.bias = 0L;
				left.certain = (right1.certain && (bit == null ? true : bit.certain) ? 1 : 0) != 0;
				mod_node((int)EnOpe.D_CAT, left, right1, bit1);
			}
		}
		/// <summary>
		/// Like concat_flag, but the appended bit is the top bit of wire. right1 is unified first,
		/// and a null wire makes left a plain let of right.
		/// </summary>
		public void concat_top(Wire left, ModWire right1, Wire wire, bool inv)
		{
			ModWire right = null;
			ModWire bit = null;
			Wire target = null;

			bit = null;

			right = unify(right1);

			if (wire == null)
			{
				let(left, right);
			}
			else
			{
				target = simple(wire);

				// The top bit index is width - 1, so an 8-bit wire gives bit 7.
				bit = mod_bit(target, target.width - 1);
				if (inv)
				{
					bit.invert_not();
				}
				// The test is on right1 as passed in, not on the unified right.
				if (right1 == null)
				{
					left.set_prop(wire.certain, 0L, 1L, 0L);
					mod_node((int)EnOpe.D_LET, left, bit);
				}
				else
				{
					// One more low bit doubles the range and may add 1. A right range of 2..5
					// gives left 4..11.
					left.minimum = right.minimum*2;
					left.maximum = right.maximum*2 + 1;

					mod_node((int)EnOpe.D_CAT, left, right, bit);
				}
			}

			return;
		}

		/// <summary>
		/// Reduces the FP wires by pairwise fp_add rounds, like a tree. For 5 wires: (0+1, 2+3, 4)
		/// gives 3, then 2, then 1. The list must hold at least one element, or fp_wires[0] throws.
		/// The caller's list is changed in place and ends with only the final wire.
		/// </summary>
		public ModWire sum_up(List<FPWire> fp_wires)
		{
			int i;
			List<FPWire> next_wires = null;
			ModWire res = null;

			res = null;

			next_wires = new List<FPWire>();
			while (fp_wires.Count > 1)
			{
				// next_wires is reused, so it is cleared at the start of every round.
				next_wires.Clear();
				for (i = 0; i < fp_wires.Count; i += 2)
				{
					// With an odd count the last wire has no partner and is carried unchanged into
					// the next round.
					if (i == fp_wires.Count - 1)
					{
						next_wires.Add(fp_wires[i]);
					}
					else
					{
						// An empty name makes fp_add produce an unnamed intermediate.
						next_wires.Add(fp_add("", fp_wires[i], fp_wires[i + 1]));
					}
				}
				// Copies the round's results back, so the loop condition sees the shrunken count.
				fp_wires.Clear();
				foreach (var wire in next_wires)
				{
					fp_wires.Add(wire);
				}
			}

			// The final FPWire's wire and fp are wrapped in a ModWire.
			res = mod_wire(fp_wires[0].wire, fp_wires[0].fp);
			// A negative result is logged through lc_chk under "sum_up" and then flipped with
			// invert_neg on the ModWire.
			if (fp_wires[0].neg)
			{
				res.lc_chk(_list, "sum_up");
				res.invert_neg();
			}

			return res;
		}

		/*
		 *	wire
		 */
		public Wire new_wire(string name, bool certain, long minimum, long maximum, long bias)
		{
			// An empty name yields a temporary wire from tmp_wire with the given properties. Any
			// other name gets a new named wire, then set_prop with the same arguments.
			Wire wire = null;
			Wire res = null;

			if (name == "")
			{
				res = tmp_wire(certain, minimum, maximum, bias);
			}
			else
			{
				wire = new_wire(name);
				wire.set_prop(certain, minimum, maximum, bias);
				res = wire;
			}

			return res;
		}
		public Wire new_wire(string name)
		{
			Wire wire;
			// An empty name always means a temporary wire, never a named one.
			if (name == "")
			{
				wire = tmp_wire();
			}
			else
			{
				wire = new Wire(name, this);
			}
			return wire;
		}

		/*
		 *	wire - 1bit
		 */
		public Wire new_flag(string name)
		{
			// A named flag is created certain with range 0..1 and bias 0. This is the same shape
			// the flag builders give non-constant outputs.
			Wire flag;
			if (name == "")
			{
				flag = tmp_flag();
			}
			else
			{
				flag = new Wire(name, true, 0L, 1L, 0L, this);
			}
			return flag;
		}

		/*
		 *	conditoinal flags
		 */
		public Wire mpx_flag(string name, ModWire cond, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			// With no condition, the result is right2 (with inv2) through let, and right1 is
			// ignored. Otherwise a D_MPX1 node takes cond and both operands, after dup, set_redor
			// for plain wires and optional invert_not.
			Wire res = null;

			if (cond == null)
			{
				res = let(name, right2, inv2);
			}
			else
			{
				res = new_flag(name);
				ModWire rt1 = dup(right1);
				ModWire rt2 = dup(right2);
				if (right1.ope == (int)EnOpe.WIRE) rt1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) rt2.set_redor();
				if (inv1) rt1.invert_not();
				if (inv2) rt2.invert_not();

				mod_node((int)EnOpe.D_MPX1, res, cond, rt1, rt2);
			}
			return res;
		}

		/*
		 *	and_flag
		 */
		public void and_flag(Wire @out, Wire right1, bool inv1, Wire right2, bool inv2)
		{
			// Wire operands are wrapped by mod_true before the ModWire overload does the work.
			and_flag(@out, mod_true(right1), inv1, mod_true(right2), inv2);
		}

		public void and_flag(Wire @out, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			// A null target is only logged to _list, and nothing is built.
			if (@out == null)
			{
				_list.Add(string.Format("*** error(and_flag): out is null. right1({0}), rignt2({1})", right1.fstr(_list), right2.fstr(_list)));
				return;
			}

			// An operand is constant one when it is "ever" and not inverted, or when it is null or
			// "never" and inverted. A null operand thus acts as constant zero; null with inv1 true
			// counts as ever.
			bool right1_ever = (right1 != null && right1.ever(_eiviron.noise_bits, _list) && !inv1) || ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && inv1);
			bool right2_ever = (right2 != null && right2.ever(_eiviron.noise_bits, _list) && !inv2) || ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && inv2);
			bool right1_never = ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && !inv1) || (right1 != null && right1.ever(_eiviron.noise_bits, _list) && inv1);
			bool right2_never = ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && !inv2) || (right2 != null && right2.ever(_eiviron.noise_bits, _list) && inv2);

			// Order matters. Both-ever gives 1, any never gives 0, and one ever makes the AND
			// equal the other operand, copied by let_flag.
			if (right1_ever && right2_ever)
			{
				// A constant one is stored as range 0..0 with bias 1.
				@out.set_prop(true, 0L, 0L, 1L);
			}
			else if (right1_never || right2_never)
			{
				@out.set_prop(true, 0L, 0L, 0L);
			}
			else if (right1_ever)
			{
				let_flag(@out, right2, inv2);
			}
			else if (right2_ever)
			{
				let_flag(@out, right1, inv1);
			}
			else
			{
				// The range is set to 0..1 before the node is added. Operands go through dup, then
				// set_redor when they are plain wires, then invert_not if asked.
				@out.set_prop(true, 0L, 1L, 0L);
				ModWire rt1 = dup(right1);
				ModWire rt2 = dup(right2);
				if (right1.ope == (int)EnOpe.WIRE) rt1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) rt2.set_redor();
				if (inv1) rt1.invert_not();
				if (inv2) rt2.invert_not();

				mod_node((int)EnOpe.B_AND, @out, rt1, rt2);
			}
		}
		public Wire and_flag(string name, Wire right1, bool inv1, Wire right2, bool inv2)
		{
			Wire res = and_flag(name, mod_true(right1), inv1, mod_true(right2), inv2);
			return res;
		}

		/// <summary>
		/// Same folding as the fill-in overload, but a constant one returns a fresh ever_flag wire.
		/// A constant zero returns null, which callers must handle.
		/// </summary>
		public Wire and_flag(string name, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			Wire res;
			ModWire rt1, rt2;
			rt1 = null;
			rt2 = null;
			Wire out1 = null;

			bool right1_ever = (right1 != null && right1.ever(_eiviron.noise_bits, _list) && !inv1) || ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && inv1);
			bool right2_ever = (right2 != null && right2.ever(_eiviron.noise_bits, _list) && !inv2) || ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && inv2);
			bool right1_never = ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && !inv1) || (right1 != null && right1.ever(_eiviron.noise_bits, _list) && inv1);
			bool right2_never = ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && !inv2) || (right2 != null && right2.ever(_eiviron.noise_bits, _list) && inv2);

			if (right1_ever && right2_ever)
			{
				res = ever_flag(name);
			}
			else if (right1_never || right2_never)
			{
				// No wire is made for a constant-zero AND.
				res = null;
			}
			else if (right1_ever)
			{
				res = let_flag(name, right2, inv2);
			}
			else if (right2_ever)
			{
				res = let_flag(name, right1, inv1);
			}
			else
			{
				rt1 = dup(right1);
				rt2 = dup(right2);
				out1 = new_flag(name);
				if (right1.ope == (int)EnOpe.WIRE) rt1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) rt2.set_redor();
				if (inv1) rt1.invert_not();
				if (inv2) rt2.invert_not();

				mod_node((int)EnOpe.B_AND, out1, rt1, rt2);
				res = out1;

			}
			return res;
		}

		/*
		 *	or_flag
		 */
		public void or_flag(Wire @out, Wire right1, bool inv1, Wire right2, bool inv2)
		{
			// Wire operands are wrapped by mod_true before the ModWire overload runs.
			or_flag(@out, mod_true(right1), inv1, mod_true(right2), inv2);
		}

		public void or_flag(Wire @out, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			ModWire neo_right1, neo_right2;
			neo_right1 = neo_right2 = null;

			if (@out == null)
			{
				_list.Add(string.Format("*** error(or_flag): out is null. right1({0}), rignt2({1})", right1.fstr(_list), right2.fstr(_list)));
				return;
			}

			bool right1_ever = (right1 != null && right1.ever(_eiviron.noise_bits, _list) && !inv1) || ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && inv1);
			bool right2_ever = (right2 != null && right2.ever(_eiviron.noise_bits, _list) && !inv2) || ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && inv2);
			bool right1_never = ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && !inv1) || (right1 != null && right1.ever(_eiviron.noise_bits, _list) && inv1);
			bool right2_never = ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && !inv2) || (right2 != null && right2.ever(_eiviron.noise_bits, _list) && inv2);

			// Dual of and_flag. Both never gives 0, either ever gives 1, and one never makes the
			// OR equal the other operand.
			if (right1_never && right2_never)
			{
				@out.set_prop(true, 0L, 0L, 0L);
			}
			else if (right1_ever || right2_ever)
			{
				@out.set_prop(true, 0L, 0L, 1L);
			}
			else if (right1_never)
			{
				let_flag(@out, right2, inv2);
			}
			else if (right2_never)
			{
				let_flag(@out, right1, inv1);
			}
			else
			{
				neo_right1 = dup(right1);
				neo_right2 = dup(right2);
				// Range 0..1 for the general case, with the same dup, set_redor and invert_not
				// steps as the AND builder.
				@out.set_prop(true, 0L, 1L, 0L);
				if (right1.ope == (int)EnOpe.WIRE) neo_right1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) neo_right2.set_redor();
				if (inv1) neo_right1.invert_not();
				if (inv2) neo_right2.invert_not();

				mod_node((int)EnOpe.B_OR, @out, neo_right1, neo_right2);
			}
		}
		public Wire or_flag(string name, Wire right1, bool inv1, Wire right2, bool inv2)
		{
			Wire res = or_flag(name, mod_true(right1), inv1, mod_true(right2), inv2);
			return res;
		}

		public Wire or_flag(string name, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			Wire res;
			ModWire neo_right1, neo_right2;
			neo_right1 = neo_right2 = null;
			Wire out1 = null;

			bool right1_ever = (right1 != null && right1.ever(_eiviron.noise_bits, _list) && !inv1) || ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && inv1);
			bool right2_ever = (right2 != null && right2.ever(_eiviron.noise_bits, _list) && !inv2) || ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && inv2);
			bool right1_never = ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && !inv1) || (right1 != null && right1.ever(_eiviron.noise_bits, _list) && inv1);
			bool right2_never = ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && !inv2) || (right2 != null && right2.ever(_eiviron.noise_bits, _list) && inv2);

			// Returns null only when both operands are constant zero. A constant one yields
			// ever_flag(name).
			if (right1_never && right2_never)
			{
				res = null;
			}
			else if (right1_ever || right2_ever)
			{
				res = ever_flag(name);
			}
			else if (right1_never)
			{
				res = let_flag(name, right2, inv2);
			}
			else if (right2_never)
			{
				res = let_flag(name, right1, inv1);
			}
			else
			{
				neo_right1 = dup(right1);
				neo_right2 = dup(right2);
				out1 = new_flag(name);
				if (right1.ope == (int)EnOpe.WIRE) neo_right1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) neo_right2.set_redor();
				if (inv1) neo_right1.invert_not();
				if (inv2) neo_right2.invert_not();

				mod_node((int)EnOpe.B_OR, out1, neo_right1, neo_right2);
				res = out1;
			}
			return res;
		}

		/*
		 *	exor_flag
		 */
		public void exor_flag(Wire @out, Wire right1, bool inv1, Wire right2, bool inv2)
		{
			// Wire operands are wrapped by mod_true before the ModWire overload runs.
			exor_flag(@out, mod_true(right1), inv1, mod_true(right2), inv2);
		}

		public void exor_flag(Wire @out, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			ModWire neo_right1, neo_right2;
			neo_right1 = neo_right2 = null;

			if (@out == null)
			{
				_list.Add(string.Format("*** error(exor_flag): out is null. right1({0}), rignt2({1})", right1.fstr(_list), right2.fstr(_list)));
				return;
			}

			// The same classification as and_flag, stored under the left1/left2 names.
			bool left1ever = (right1 != null && right1.ever(_eiviron.noise_bits, _list) && !inv1) || ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && inv1);
			bool left2ever = (right2 != null && right2.ever(_eiviron.noise_bits, _list) && !inv2) || ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && inv2);
			bool left1nev = ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && !inv1) || (right1 != null && right1.ever(_eiviron.noise_bits, _list) && inv1);
			bool left2nev = ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && !inv2) || (right2 != null && right2.ever(_eiviron.noise_bits, _list) && inv2);

			// Two equal constants give 0 and two different constants give 1. After these two tests
			// at most one operand can still be constant.
			if ((left1nev && left2nev) || (left1ever && left2ever))
			{
				@out.set_prop(true, 0L, 0L, 0L);
			}
			else if ((left1nev && left2ever) || (left1ever && left2nev))
			{
				@out.set_prop(true, 0L, 0L, 1L);
			}
			else if (left1nev)
			{
				// XOR with constant zero is the other operand unchanged.
				let_flag(@out, right2, inv2);
			}
			else if (left2nev)
			{
				let_flag(@out, right1, inv1);
			}
			else if (left1ever)
			{
				// XOR with constant one is the other operand with its inversion flipped. For
				// example, with right1 ever and inv2 false, out becomes NOT right2.
				let_flag(@out, right2, inv2 ? false : true);
			}
			else if (left2ever)
			{
				let_flag(@out, right1, inv1 ? false : true);
			}
			else
			{
				neo_right1 = dup(right1);
				neo_right2 = dup(right2);
				// General case: a B_XOR node over the prepared operands, with output range 0..1.
				@out.set_prop(true, 0L, 1L, 0L);
				if (right1.ope == (int)EnOpe.WIRE) neo_right1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) neo_right2.set_redor();
				if (inv1) neo_right1.invert_not();
				if (inv2) neo_right2.invert_not();

				mod_node((int)EnOpe.B_XOR, @out, neo_right1, neo_right2);
			}
		}
		public Wire exor_flag(string name, Wire right1, bool inv1, Wire right2, bool inv2)
		{
			Wire res = exor_flag(name, mod_true(right1), inv1, mod_true(right2), inv2);
			return res;
		}

		public Wire exor_flag(string name, ModWire right1, bool inv1, ModWire right2, bool inv2)
		{
			ModWire neo_right1, neo_right2;
			neo_right1 = neo_right2 = null;
			Wire res;

			bool left1ever = (right1 != null && right1.ever(_eiviron.noise_bits, _list) && !inv1) || ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && inv1);
			bool left2ever = (right2 != null && right2.ever(_eiviron.noise_bits, _list) && !inv2) || ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && inv2);
			bool left1nev = ((right1 == null || right1.never(_eiviron.noise_bits, _list)) && !inv1) || (right1 != null && right1.ever(_eiviron.noise_bits, _list) && inv1);
			bool left2nev = ((right2 == null || right2.never(_eiviron.noise_bits, _list)) && !inv2) || (right2 != null && right2.ever(_eiviron.noise_bits, _list) && inv2);
			Wire out1 = null;

			if ((left1nev && left2nev) || (left1ever && left2ever))
			{
				// Unlike the AND and OR named overloads, a constant-zero XOR gets a real wire
				// (range 0..0, bias 0) rather than null.
				res = new_wire(name, true, 0L, 0L, 0L);
			}
			else if ((left1nev && left2ever) || (left1ever && left2nev))
			{
				res = ever_flag(name);
			}
			else if (left1nev)
			{
				res = let_flag(name, right2, inv2);
			}
			else if (left2nev)
			{
				res = let_flag(name, right1, inv1);
			}
			else if (left1ever)
			{
				// inv2 ? false : true is simply the negation of inv2.
				res = let_flag(name, right2, inv2 ? false : true);
			}
			else if (left2ever)
			{
				res = let_flag(name, right1, inv1 ? false : true);
			}
			else
			{
				neo_right1 = dup(right1);
				neo_right2 = dup(right2);
				out1 = new_flag(name);
				if (right1.ope == (int)EnOpe.WIRE) neo_right1.set_redor();
				if (right2.ope == (int)EnOpe.WIRE) neo_right2.set_redor();
				if (inv1) neo_right1.invert_not();
				if (inv2) neo_right2.invert_not();

				mod_node((int)EnOpe.B_XOR, out1, neo_right1, neo_right2);
				res = out1;
			}
			return res;
		}

		/*
		 *	let_flag
		 */
		public void let_flag(Wire @out, Wire right1, bool inv1)
		{
			// Wire operand is wrapped by mod_true before the ModWire overload.
			let_flag(@out, mod_true(right1), inv1);
		}

		public void let_flag(Wire @out, ModWire right1, bool inv1)
		{
			ModWire neo = null;

			// A null target is only logged, and nothing is built.
			if (@out == null)
			{
				_list.Add(string.Format("*** error(let_flag): out is null. right1({0})", right1.fstr(_list)));
				return;
			}

			// A null source is constant zero, so out becomes constant 1 when inverted and constant
			// 0 otherwise. No node is added.
			if (right1 == null)
			{
				if (inv1)
				{
					@out.set_prop(true, 0L, 0L, 1L);
				}
				else
				{
					@out.set_prop(true, 0L, 0L, 0L);
				}
				return;
			}

			// Otherwise out becomes a 0..1 flag driven by a D_LET node from the prepared copy.
			neo = dup(right1);
			@out.set_prop(true, 0L, 1L, 0L);
			if (right1.ope == (int)EnOpe.WIRE) neo.set_redor();
			if (inv1) neo.invert_not();

			mod_node((int)EnOpe.D_LET, @out, neo);
		}
		public Wire let_flag(string name, Wire right1, bool inv1)
		{
			Wire res = let_flag(name, mod_true(right1), inv1);
			return res;
		}

		public Wire let_flag(string name, ModWire right1, bool inv1)
		{
			Wire res;
			ModWire neo = null;
			Wire out1 = null;

			// A null source gives ever_flag when inverted and null otherwise. The null return
			// stands for constant zero.
			if (right1 == null)
			{
				if (inv1)
				{
					res = ever_flag(name);
				}
				else
				{
					res = null;
				}
			}
			else
			{
				neo = dup(right1);
				out1 = new_flag(name);
				if (right1.ope == (int)EnOpe.WIRE) neo.set_redor();
				if (inv1) neo.invert_not();

				mod_node((int)EnOpe.D_LET, out1, neo);
				res = out1;
			}
			return res;
		}

		/*
		 *	ever flag
		 */
		public Wire ever_flag(string name)
		{
			// A constant-one flag uses the same encoding (range 0..0, bias 1) that the fill-in
			// builders write for an always-true result.
			Wire ever = null;

			ever = new_wire(name);
			ever.set_prop(true, 0L, 0L, 1L);

			Wire res = ever;
			return res;
		}

		//
		// inter module link
		//
		public Link make_inlink(string name, Link external)
		{
			// Makes a local Link mirroring an external one into this module. It copies certain,
			// guaranteed_bits and the man content, and pairs external.man with local.man through
			// add_inport. The call fails with a logged error and null when the external link or
			// its man is missing.
			Link local = null;

			if (external == null || external.man == null)
			{
				_list.Add(string.Format("*** error(local_link): external link is nullptr. module({0}), name({1})", this.name, name));
				return null;
			}

			local = new Link(name, this);
			local.certain = external.certain;
			local.guaranteed_bits = external.guaranteed_bits;

			local.man.copy(external.man);
			add_inport(external.man, local.man);

			if (external.exp != null)
			{
				// Each optional side wire on the external link gets a local wire named name plus a
				// suffix, with the same range and bias, and its own inport.
				local.exp = new Wire(name + "_exp", true, external.exp.minimum, external.exp.maximum, external.exp.bias, this);
				add_inport(external.exp, local.exp);
			}
			if (external.of != null)
			{
				local.of = new Wire(name + "_of", true, external.of.minimum, external.of.maximum, external.of.bias, this);
				add_inport(external.of, local.of);
			}
			if (external.uf != null)
			{
				local.uf = new Wire(name + "_uf", true, external.uf.minimum, external.uf.maximum, external.uf.bias, this);
				add_inport(external.uf, local.uf);
			}
			if (external.nan != null)
			{
				local.nan = new Wire(name + "_nan", true, external.nan.minimum, external.nan.maximum, external.nan.bias, this);
				add_inport(external.nan, local.nan);
			}

			return local;
		}
		/// <summary>
		/// Same as the other make_inlink, except errors go to the given list instead of _list.
		/// </summary>
		public Link make_inlink(string name, Link external, IndentedList list)
		{
			Link local = null;

			if (external == null || external.man == null)
			{
				list.Add(string.Format("*** error(local_link): external link is nullptr. module({0}), name({1})", this.name, name));
				return null;
			}

			local = new Link(name, this);
			local.certain = external.certain;
			local.guaranteed_bits = external.guaranteed_bits;

			local.man.copy(external.man);
			add_inport(external.man, local.man);

			if (external.exp != null)
			{
				local.exp = new Wire(name + "_exp", true, external.exp.minimum, external.exp.maximum, external.exp.bias, this);
				add_inport(external.exp, local.exp);
			}
			if (external.of != null)
			{
				local.of = new Wire(name + "_of", true, external.of.minimum, external.of.maximum, external.of.bias, this);
				add_inport(external.of, local.of);
			}
			if (external.uf != null)
			{
				local.uf = new Wire(name + "_uf", true, external.uf.minimum, external.uf.maximum, external.uf.bias, this);
				add_inport(external.uf, local.uf);
			}
			if (external.nan != null)
			{
				local.nan = new Wire(name + "_nan", true, external.nan.minimum, external.nan.maximum, external.nan.bias, this);
				add_inport(external.nan, local.nan);
			}

			return local;
		}

		public void set_outlink(Link external, Link local)
		{
			// Both-null is checked first so the messages below can name the other, non-null link.
			if (external == null && local == null)
			{
				_list.Add(string.Format("*** error(set_outlink): both link is nullptr. module({0})", name));
				return;
			}

			if (external == null || external.man == null)
			{
				_list.Add(string.Format("*** error(set_outlink): external link is nullptr. module({0}), local({1})", name, local.name));
				return;
			}

			if (local == null || local.man == null)
			{
				_list.Add(string.Format("*** error(set_outlink): local link is nullptr. module({0}), external({1})", name, external.name));
				return;
			}

			// Copies local into external and pairs them with add_outport, the reverse direction of
			// make_inlink.
			external.man.copy(local.man);
			external.certain = local.certain;
			external.guaranteed_bits = local.guaranteed_bits;
			add_outport(external.man, local.man);

			if (local.exp != null)
			{
				// A missing external exp is created with local's range, then overwritten by copy.
				if (external.exp == null)
				{
					external.exp = new Wire(external.name + "_exp", true, local.exp.minimum, local.exp.maximum, local.exp.bias, this);
				}
				external.exp.copy(local.exp);
				add_outport(external.exp, local.exp);
			}
			if (local.of != null)
			{
				if (external.of == null)
				{
					// A missing of, uf or nan is created as a 0..1 flag before copy.
					external.of = new Wire(external.name + "_of", true, 0L, 1L, 0L, this);
				}
				external.of.copy(local.of);
				add_outport(external.of, local.of);
			}
			if (local.uf != null)
			{
				if (external.uf == null)
				{
					external.uf = new Wire(external.name + "_uf", true, 0L, 1L, 0L, this);
				}
				external.uf.copy(local.uf);
				add_outport(external.uf, local.uf);
			}
			if (local.nan != null)
			{
				if (external.nan == null)
				{
					external.nan = new Wire(external.name + "_nan", true, 0L, 1L, 0L, this);
				}
				external.nan.copy(local.nan);
				add_outport(external.nan, local.nan);
			}
			// certain is assigned again once all side wires are done.
			external.certain = local.certain;

		}
		/// <summary>
		/// Unlike the other set_outlink, this does not copy guaranteed_bits, marks external as
		/// specified, and logs to the given list.
		/// </summary>
		public void set_outlink(Link external, Link local, IndentedList list)
		{
			if (external == null && local == null)
			{
				list.Add(string.Format("*** error(set_outlink): both link is nullptr. module({0})", name));
				return;
			}

			if (external == null || external.man == null)
			{
				list.Add(string.Format("*** error(set_outlink): external link is nullptr. module({0}), local({1})", name, local.name));
				return;
			}

			if (local == null || local.man == null)
			{
				list.Add(string.Format("*** error(set_outlink): local link is nullptr. module({0}), external({1})", name, external.name));
				return;
			}

			external.man.copy(local.man);
			external.certain = local.certain;
			add_outport(external.man, local.man);
			external.specified = true;

			if (local.exp != null)
			{
				// Side wires that are zero width with zero bias are constant zero and are skipped.
				// So a local of fixed at 0 creates no external.of.
				if (local.exp.width != 0 || local.exp.bias != 0)
				{
					if (external.exp == null)
					{
						external.exp = new Wire(external.name + "_exp", true, local.exp.minimum, local.exp.maximum, local.exp.bias, this);
					}
					external.exp.copy(local.exp);
					add_outport(external.exp, local.exp);
				}
			}
			if (local.of != null)
			{
				if (local.of.width != 0 || local.of.bias != 0)
				{
					if (external.of == null)
					{
						external.of = new Wire(external.name + "_of", true, 0L, 1L, 0L, this);
					}
					external.of.copy(local.of);
					add_outport(external.of, local.of);
				}
			}
			if (local.uf != null)
			{
				if (local.uf.width != 0 || local.uf.bias != 0)
				{
					if (external.uf == null)
					{
						external.uf = new Wire(external.name + "_uf", true, 0L, 1L, 0L, this);
					}
					external.uf.copy(local.uf);
					add_outport(external.uf, local.uf);
				}
			}
			if (local.nan != null)
			{
				if (local.nan.width != 0 || local.nan.bias != 0)
				{
					if (external.nan == null)
					{
						external.nan = new Wire(external.name + "_nan", true, 0L, 1L, 0L, this);
					}
					external.nan.copy(local.nan);
					add_outport(external.nan, local.nan);
				}
			}
			external.certain = local.certain;
			external.specified = true;
		}

	}
}
