/*
 * Builds arithmetic on the Module's netlist of wires: negation, logical not, and addition or
 * subtraction of ModWire operands and of Link values made of man, exp, of, uf and nan wires.
 * add_sub holds the core rules: constant operands and wires of width zero fold into a constant or
 * into the other operand's bias, and only two real wires create an ADD node. The Link add and sub
 * first bring both man wires to a common exp by shifting, then call the ModWire add or sub on
 * them. They then merge the of and uf flags and, when _eiviron.nan_wire is set, OR the flags into
 * nan.
 */
using System.Runtime.InteropServices;

namespace BELVIFEN
{
	public partial class Module
	{
		/// <summary>
		/// Delegates to let with its negate flag set, so the new named wire carries the negated
		/// value of right1.
		/// </summary>
		public Wire let_neg(string name, ModWire right1)
		{
			Wire Out = let(name, right1, true);
			return Out;
		}

		/// <summary>
		/// Negates only the man part. The exp, of, uf and nan parts are copied unchanged into fresh
		/// wires named after left. A part that is null in right1 is left as it already is in left.
		/// </summary>
		public void let_neg(Link left, Link right1)
		{
			let_neg(left.man, mod_wire(right1.man));
			if (right1.exp != null)
			{
				left.exp = new Wire(left.name + "_exp", this);
				let(left.exp, mod_wire(right1.exp));
			}
			if (right1.of != null)
			{
				left.of = new Wire(left.name + "_of", this);
				let(left.of, mod_wire(right1.of));
			}
			if (right1.uf != null)
			{
				left.uf = new Wire(left.name + "_uf", this);
				let(left.uf, mod_wire(right1.uf));
			}
			if (right1.nan != null)
			{
				left.nan = new Wire(left.name + "_nan", this);
				let(left.nan, mod_wire(right1.nan));
			}
		}
		/// <summary>
		/// Drives left with 1 when mw is zero and 0 otherwise. Constants are folded at build time,
		/// and only a real wire adds a LET node.
		/// </summary>
		public void let_not(Wire left, ModWire mw)
		{
			ModWire mw2 = null;

			if (left == null)
			{
				left = tmp_wire();
			}

			// A null operand counts as zero, so its logical not is the constant 1, and that result
			// is certain.
			if (mw == null)
			{
				left.set_prop(true, 0, 0, 1);
			}
			else if (mw.wire == null)
			{
				// For a constant operand the result is also a constant, with mw's certainty. For
				// example, value 5 gives 0 and value 0 gives 1.
				left.set_prop(mw.certain, 0, 0, mw.value == 0 ? 1 : 0);
			}
			else
			{
				// Works on a duplicate so that set_redor and invert_not do not change the caller's
				// ModWire.
				mw2 = dup(mw);
				mw2.set_redor();
				mw2.invert_not();
				// The result is a one-bit range of 0 to 1 with bias 0, and it takes the certainty
				// of the reduced operand.
				left.set_prop(mw2.certain, 0, 1, 0);
				mod_node(Node.LET, left, mw2);
			}
		}
        /// <summary>
        /// Same logic as the Wire overload, but it creates and returns a named wire. It also folds
        /// a wire of width zero, using its bias as the constant value.
        /// </summary>
        public Wire let_not(string name, ModWire mw)
        {
            Wire Out = null;
            ModWire mw2 = null;
            Wire wa = null;
            if (mw == null)
            {
                Out = new_wire(name, true, 0, 0, 1);
            }
            else if (mw.wire == null)
            {
                Out = new_wire(name, true, 0, 0, mw.value == 0 ? 1 : 0);
            }
            else if (mw.wire.width == 0)
            {
                // A wire of width zero holds only its bias, so it is treated like a constant. For
                // example, bias 0 gives 1.
                Out = new_wire(name, true, 0, 0, mw.wire.bias == 0 ? 1 : 0);
            }
            else
            {
                // For a real wire, the operand is reduced with set_redor and inverted, then fed
                // through a LET node into a 0..1 wire.
                mw2 = dup(mw);
                mw2.set_redor();
                mw2.invert_not();
                wa = new_wire(name, true, 0, 1, 0);
                mod_node(Node.LET, wa, mw2);
                Out = wa;
            }
            return Out;
        }
        /// <summary>
        /// Sets left to (neg1 ? -right1 : right1) + (neg2 ? -right2 : right2). It prefers folding
        /// constants into a constant or into a bias over emitting an ADD node. The result is
        /// certain only when both operands are certain.
        /// </summary>
        public void add_sub(Wire left, ModWire right1, [MarshalAs(UnmanagedType.U1)] bool neg1, ModWire right2, [MarshalAs(UnmanagedType.U1)] bool neg2)
        {
            bool cert = false;
            long v1, v2;
            ModWire mw1 = null;
            ModWire mw2 = null;

            // A null left gets a fresh unnamed wire, which the caller does not receive back.
            if (left == null)
            {
                left = new_wire("");
            }

            // With no operands the sum is the certain constant 0.
            if (right1 == null && right2 == null)
            {
                left.set_prop(true, 0, 0, 0);
            }
            else if (right1 == null)
            {
                // A single operand is copied, negated if asked, and keeps its own certainty.
                let(left, right2, neg2, right2.certain);
            }
            else if (right2 == null)
            {
                let(left, right1, neg1, right1.certain);
            }
            else
            {
                // Each operand's constant part is value for a pure constant or bias for a wire,
                // and the sign flag is applied to it. Example: constant 5 with neg1 and constant 2
                // give v1 = -5 and v2 = 2.
                cert = right1.certain && right2.certain;

                v1 = right1.wire == null ? right1.value : right1.bias;
                if (neg1) v1 = -v1;
                v2 = right2.wire == null ? right2.value : right2.bias;
                if (neg2) v2 = -v2;
                // Both operands are constant, so the result is a constant. With the values above
                // it is -5 + 2 = -3.
                if (right1.wire == null && right2.wire == null)
                {
                    left.set_prop(cert, 0, 0, v1 + v2);
                }
                else if (right1.wire == null)
                {
                    // Adding a constant zero leaves the wire operand as it is. Otherwise the
                    // constant is added to the copied wire's bias, so no ADD node is needed.
                    if (right1.value == 0)
                    {
                        let(left, right2, neg2, cert);
                    }
                    else
                    {
                        let(left, right2, neg2, cert);
                        // let sets the bias from right2 first, so this addition must come after
                        // the let.
                        left.bias = left.bias + v1;
                        left.certain = cert;
                    }
                }
                else if (right2.wire == null)
                {
                    if (right2.value == 0)
                    {
                        let(left, right1, neg1, cert);
                    }
                    else
                    {
                        let(left, right1, neg1, cert);
                        left.bias = left.bias + v2;
                        left.certain = cert;
                    }
                }
                else if (right1.wire.width == 0 && right2.wire.width == 0)
                {
                    // Two wires of width zero are also pure constants, so their biases fold into
                    // one constant.
                    left.set_prop(cert, 0, 0, v1 + v2);
                }
                else if (right1.wire.width == 0)
                {
                    // A wire of width zero acts like a constant: its signed bias v1 is added to
                    // the bias of the other wire's copy.
                    if (right1.bias == 0)
                    {
                        let(left, right2, neg2, cert);
                    }
                    else
                    {
                        let(left, right2, neg2, cert);
                        left.bias = left.bias + v1;
                        left.certain = cert;
                    }
                }
                else if (right2.wire.width == 0)
                {
                    if (right2.bias == 0)
                    {
                        let(left, right1, neg1, cert);
                    }
                    else
                    {
                        let(left, right1, neg1, cert);
                        left.bias = left.bias + v2;
                        left.certain = cert;
                    }
                }
                else
                {
                    // General case. Both operands are duplicated before invert_neg so that the
                    // caller's ModWires stay unchanged.
                    mw1 = dup(right1);
                    if (neg1) mw1.invert_neg();
                    mw2 = dup(right2);
                    if (neg2) mw2.invert_neg();
                    // The result range is the sum of the operand ranges. For example, [0,3] +
                    // [-2,1] gives [-2,4], and the biases add too.
                    left.set_prop(cert, mw1.minimum + mw2.minimum, mw1.maximum + mw2.maximum, mw1.bias + mw2.bias);
                    mod_node(Node.ADD, left, mw1, mw2);
                }
            }
        }
        /// <summary>
        /// Same folding rules as the Wire overload, but it returns a new named wire instead of
        /// filling one in. When both operands are null it returns null rather than a constant 0.
        /// </summary>
        public Wire add_sub(string name, ModWire right1, [MarshalAs(UnmanagedType.U1)] bool neg1, ModWire right2, [MarshalAs(UnmanagedType.U1)] bool neg2)
        {
            Wire Out = null;
            bool cert;
            long v1, v2;
            ModWire mw1 = null;
            ModWire mw2 = null;
            Wire w3 = null;
            Wire w2 = null;
            Wire w1 = null;

            if (right1 == null && right2 == null)
            {
                Out = null;
            }
            else if (right1 == null)
            {
                Out = let(name, right2, neg2, right2.certain);
            }
            else if (right2 == null)
            {
                Out = let(name, right1, neg1, right1.certain);
            }
            else
            {
                cert = right1.certain && right2.certain;

                v1 = right1.wire == null ? right1.value : right1.bias;
                if (neg1) v1 = -v1;
                v2 = right2.wire == null ? right2.value : right2.bias;
                if (neg2) v2 = -v2;
                if (right1.wire == null && right2.wire == null)
                {
                    Out = new_wire(name, cert, 0, 0, v1 + v2);
                }
                else if (right1.wire == null)
                {
                    if (right1.value == 0)
                    {
                        Out = let(name, right2, neg2, cert);
                    }
                    else
                    {
                        // A fresh named wire is needed here because the constant must be added to
                        // the bias after let has copied right2.
                        w1 = new_wire(name);
                        let(w1, right2, neg2, cert);
                        w1.bias = w1.bias + v1;
                        w1.certain = cert;
                        Out = w1;
                    }
                }
                else if (right2.wire == null)
                {
                    if (right2.value == 0)
                    {
                        Out = let(name, right1, neg1, cert);
                    }
                    else
                    {
                        w2 = new_wire(name);
                        let(w2, right1, neg1, cert);
                        w2.bias = w2.bias + v2;
                        w2.certain = cert;
                        Out = w2;
                    }
                }
                else if (right1.wire.width == 0 && right2.wire.width == 0)
                {
                    Out = new_wire(name, cert, 0, 0, v1 + v2);
                }
                else if (right1.wire.width == 0)
                {
                    if (right1.bias == 0)
                    {
                        Out = let(name, right2, neg2, cert);
                    }
                    else
                    {
                        w3 = new_wire(name);
                        let(w3, right2, neg2, cert);
                        w3.bias = w3.bias + v1;
                        w3.certain = cert;
                        Out = w3;
                    }
                }
                else if (right2.wire.width == 0)
                {
                    if (right2.bias == 0)
                    {
                        Out = let(name, right1, neg1, cert);
                    }
                    else
                    {
                        w3 = new_wire(name);
                        let(w3, right1, neg1, cert);
                        w3.bias = w3.bias + v2;
                        w3.certain = cert;
                        Out = w3;
                    }
                }
                else
                {
                    // Only two wires of nonzero width reach this point. The ADD node's output
                    // range and bias are the sums taken after any negation.
                    mw1 = dup(right1);
                    if (neg1) mw1.invert_neg();
                    mw2 = dup(right2);
                    if (neg2) mw2.invert_neg();
                    Out = new_wire(name, cert, mw1.minimum + mw2.minimum, mw1.maximum + mw2.maximum, mw1.bias + mw2.bias);
                    mod_node(Node.ADD, Out, mw1, mw2);
                }
            }
            return Out;
        }
		/// <summary>
		/// Adds two Link values. If their exp wires differ, one man wire is shifted by the exp
		/// difference so both share one exp before the man wires are added. It then derives the of,
		/// uf and, optionally, nan parts of the result.
		/// </summary>
		public Link add(string name, Link in1, Link in2)
		{
			Link Out = null;
			OrNodes ors;
			Wire adj1, adj2, diff1, diff2, diff;
			Wire wa = null, wb = null, wc = null, diff3 = null, wd = null, we = null, wf = null, wg = null, wh = null, wi = null, wj = null, wk = null, wl = null, wm = null, wn = null;

			Out = new Link(name, this);
			// When the exp wires are equal, the man wires add directly. An exp that is a constant
			// zero (width 0 and bias 0) is not given to the result at all.
			if (Wire.eq(in1.exp, in2.exp))
			{
				add(Out.man, mod_wire(in1.man), mod_wire(in2.man));
				if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
				{
					Out.exp = new Wire(in1.name + "_exp", this);
					let(Out.exp, mod_wire(in1.exp));
				}
			}
			else if (in1.certain && in2.certain)
			{
				// Both inputs are certain. A null exp counts as 0. If in1's exp can never be below
				// in2's, the difference is at least zero and in1.man can be shifted left.
				if ((in1.exp == null ? 0 : in1.exp.s_min) >=
					(in2.exp == null ? 0 : in2.exp.s_max))
				{
					// Example: exp 4 and exp 2 give a difference of 2. in1.man is shifted left by
					// 2, and the sum then uses exp 2, the smaller one.
					wa = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					wb = shift_left("adj1", "1", in1.man, wa);
					add(Out.man, mod_wire(wb), mod_wire(in2.man));
					if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0))
					{
						Out.exp = new Wire(name + "_exp", true,
							in2.exp.minimum, in2.exp.maximum, in2.exp.bias, this);
						let(Out.exp, mod_wire(in2.exp));
					}
				}
				else if ((in2.exp == null ? 0 : in2.exp.s_min) >=
					(in1.exp == null ? 0 : in1.exp.s_max))
				{
					wc = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					wd = shift_left("adj2", "2", in2.man, wc);
					add(Out.man, mod_wire(in1.man), mod_wire(wd));
					if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
					{
						Out.exp = new Wire(name + "_exp", true,
							in1.exp.minimum, in1.exp.maximum, in1.exp.bias, this);
						let(Out.exp, mod_wire(in1.exp));
					}
				}
				else
				{
					// The exp ranges overlap, so the order is not known at build time. Both
					// shifted forms are built, and if_sgn chooses between shifted and unshifted
					// man by the sign of the exp difference.
					diff1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					adj1 = shift_left("adj1", "1", in1.man, diff1);
					diff2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					adj2 = shift_left("adj2", "2", in2.man, diff2);
					we = if_sgn("adj1s", diff2, adj1, in1.man);
					wf = if_sgn("adj2s", diff1, adj2, in2.man);
					add(Out.man, mod_wire(we), mod_wire(wf));
					Out.exp = new Wire(name + "_exp", this);
					// The result exp is also chosen by the sign of diff2, between in2.exp and
					// in1.exp, to match the chosen alignment.
					if_sgn(Out.exp, diff2, in2.exp, in1.exp);
				}
			}
			else if (!in1.certain && !in2.certain)
			{
				// Both inputs are uncertain. Here the operand with the smaller exp has its man
				// shifted right, and the result keeps the larger exp.
				if ((in1.exp == null ? 0 : in1.exp.s_max) <=
					(in2.exp == null ? 0 : in2.exp.s_min))
				{
					wg = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					// Example: exp 1 and exp 3 give a difference of 2. in1.man is shifted right by
					// 2, and the sum uses exp 3.
					wh = shift_right("adj1", "1", in1.man, wg);
					add(Out.man, mod_wire(wh), mod_wire(in2.man));
					if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0))
					{
						Out.exp = new Wire(name + "_exp", this);
						let(Out.exp, mod_wire(in2.exp));
					}
				}
				else if ((in2.exp == null ? 0 : in2.exp.s_max) <=
					(in1.exp == null ? 0 : in1.exp.s_min))
				{
					wi = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					wj = shift_right("adj2", "2", in2.man, wi);
					add(Out.man, mod_wire(in1.man), mod_wire(wj));
					if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
					{
						Out.exp = new Wire(name + "_exp", this);
						let(Out.exp, mod_wire(in1.exp));
					}
				}
				else
				{
					// The overlapping case mirrors the certain branch, but it shifts right and
					// selects with if_sgn on both differences.
					diff1 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					adj1 = shift_right("adj1", "1", in1.man, diff1);
					diff2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					adj2 = shift_right("adj2", "2", in2.man, diff2);
					wk = if_sgn("adj1s", diff2, adj1, in1.man);
					wl = if_sgn("adj2s", diff1, adj2, in2.man);
					add(Out.man, mod_wire(wk), mod_wire(wl));
					Out.exp = new Wire(name + "_exp", this);
					if_sgn(Out.exp, diff2, in2.exp, in1.exp);
				}
			}
			else if (in1.certain && !in2.certain)
			{
				// When only in1 is certain, in2.man is always shifted left by exp2 - exp1 with no
				// range check, and the result takes in1's exp.
				diff3 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
				wm = shift_left("adj2", "2", in2.man, diff3);
				add(Out.man, mod_wire(in1.man), mod_wire(wm));
				if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
				{
					Out.exp = new Wire(name + "_exp", this);
					let(Out.exp, mod_wire(in1.exp));
				}
			}
			else if (!in1.certain && in2.certain)
			{
				// Mirror case: in1.man is shifted left by exp1 - exp2 so that the result can keep
				// the exp of the certain in2.
				diff = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
				wn = shift_left("adj1", "1", in1.man, diff);
				add(Out.man, mod_wire(wn), mod_wire(in2.man));
				if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0))
				{
					Out.exp = new Wire(name + "_exp", this);
					let(Out.exp, mod_wire(in2.exp));
				}
			}
			// The result gets an of wire only if at least one input has an of that is not a
			// constant zero.
			if (((in1.of != null && (in1.of.width != 0 || in1.of.bias != 0) || (in2.of != null && (in2.of.width != 0 || in2.of.bias != 0)))))
			{
				// If either input's of range excludes zero, that flag is surely set, so the
				// result's of is the constant 1.
				if ((in1.of != null && (in1.of.s_max < 0 || in1.of.s_min > 0)) ||
					(in2.of != null && (in2.of.s_max < 0 || in2.of.s_min > 0)))
				{
					Out.of = new Wire(Out.name + "_of", true, 0, 0, 1, this);
				}
				else
				{
					// Otherwise the result is a 0..1 wire. It copies the only meaningful input
					// flag or ORs both flags.
					Out.of = new Wire(Out.name + "_of", true, 0, 1, 0, this);
					if (in1.of == null || (in1.of.width == 0 && in1.of.bias == 0))
					{
						let(Out.of, mod_wire(in2.of));
					}
					else if (in2.of == null || (in2.of.width == 0 && in2.of.bias == 0))
					{
						let(Out.of, mod_wire(in1.of));
					}
					else
					{
						or(Out.of, in1.of, in2.of);
					}
				}
			}
			// The uf flag follows the same rules as of: constant 1 when either input's range
			// excludes zero, otherwise a copy or an OR.
			if (((in1.uf != null && (in1.uf.width != 0 || in1.uf.bias != 0) ||
				 (in2.uf != null && (in2.uf.width != 0 || in2.uf.bias != 0)))))
			{
				if ((in1.uf != null && (in1.uf.s_max < 0 || in1.uf.s_min > 0)) ||
					(in2.uf != null && (in2.uf.s_max < 0 || in2.uf.s_min > 0)))
				{
					Out.uf = new Wire(Out.name + "_uf", true, 0, 0, 1, this);
				}
				else
				{
					Out.uf = new Wire(Out.name + "_uf", true, 0, 1, 0, this);
					if (in1.uf == null || (in1.uf.width == 0 && in1.uf.bias == 0))
					{
						let(Out.uf, mod_wire(in2.uf));
					}
					else if (in2.uf == null || (in2.uf.width == 0 && in2.uf.bias == 0))
					{
						let(Out.uf, mod_wire(in1.uf));
					}
					else
					{
						or(Out.uf, in1.uf, in2.uf);
					}
				}
			}
			// The nan part is the OR of both inputs' nan wires and the result's own of and uf.
			// Because of that, of and uf must be built first.
			if (_eiviron.nan_wire)
			{
				ors = new OrNodes();
				ors.Add(in1.nan);
				ors.Add(in2.nan);
				ors.Add(Out.of, Out.uf);
				Out.nan = this.ors(Out.name + "_nan", ors);
			}
			return Out;
		}
		/// <summary>
		/// Addition is add_sub with neither operand negated.
		/// </summary>
		public void add(Wire left, ModWire right1, ModWire right2)
		{
			add_sub(left, right1, false, right2, false);
		}
		public Wire add(string name, ModWire right1, ModWire right2)
		{
			Wire Out = null;
			Out = add_sub(name, right1, false, right2, false);
			return Out;
		}
		public void sub(Link @out, Link in1, Link in2)
		{
			OrNodes ors;
			Wire adj1, adj2, diff1, diff2;
			Wire wa = null, wb = null, wc = null, wd = null, we = null, wf = null, wg = null, wh = null, wi = null, wj = null, wk = null, wl = null, wn = null, wo = null;

			// With equal exp wires the man wires subtract directly, and exp is copied unless it is
			// a constant zero.
			if (Wire.eq(in1.exp, in2.exp))
			{
				sub(@out.man, mod_wire(in1.man), mod_wire(in2.man));
				if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
				{
					@out.exp = new Wire(@out.name + "_exp", this);
					let(@out.exp, mod_wire(in1.exp));
				}
			}
			else if (in1.certain && in2.certain)
			{
				if ((in1.exp == null ? 0 : in1.exp.s_min) >=
					(in2.exp == null ? 0 : in2.exp.s_max))
				{
					wa = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					// Example: exp 4 and exp 2 give a difference of 2. simple(in1.man) is shifted
					// left by 2, in2.man is subtracted from it, and the result keeps exp 2.
					wb = shift_left("adj1", "1", simple(in1.man), wa);
					sub(@out.man, mod_wire(wb), mod_wire(in2.man));
					if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0))
					{
						@out.exp = new Wire(@out.name + "_exp", true,
							in2.exp.minimum, in2.exp.maximum, in2.exp.bias, this);
						let(@out.exp, mod_wire(in2.exp));
					}
				}
				else if ((in2.exp == null ? 0 : in2.exp.s_min) >=
					(in1.exp == null ? 0 : in1.exp.s_max))
				{
					wc = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					wd = shift_left("adj2", "2", simple(in2.man), wc);
					sub(@out.man, mod_wire(in1.man), mod_wire(wd));
					if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
					{
						@out.exp = new Wire(@out.name + "_exp", true,
							in1.exp.minimum, in1.exp.maximum, in1.exp.bias, this);
						let(@out.exp, mod_wire(in1.exp));
					}
				}
				else
				{
					diff1 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
					adj1 = shift_left("adj1", "1", simple(in1.man), diff1);
					diff2 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
					adj2 = shift_left("adj2", "2", simple(in2.man), diff2);
					// Unlike add, the selection for adj1s tests diff1 and puts in1.man before
					// adj1. The exp choice still uses diff2.
					we = if_sgn("adj1s", diff1, in1.man, adj1);
					wf = if_sgn("adj2s", diff2, in2.man, adj2);
					sub(@out.man, mod_wire(we), mod_wire(wf));
					@out.exp = new Wire(@out.name + "_exp", this);
					if_sgn(@out.exp, diff2, in2.exp, in1.exp);
				}
			}
			else if (!in1.certain && !in2.certain)
			{
				if ((in1.exp == null ? 0 : in1.exp.s_max) <=
					(in2.exp == null ? 0 : in2.exp.s_min))
				{
					wg = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					wh = shift_right("adj1", "1", simple(in1.man), wg);
					sub(@out.man, mod_wire(wh), mod_wire(in2.man));
					if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0))
					{
						@out.exp = new Wire(@out.name + "_exp", this);
						let(@out.exp, mod_wire(in2.exp));
					}
				}
				else if ((in2.exp == null ? 0 : in2.exp.s_max) <=
					(in1.exp == null ? 0 : in1.exp.s_min))
				{
					wi = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					wj = shift_right("adj2", "2", simple(in2.man), wi);
					sub(@out.man, mod_wire(in1.man), mod_wire(wj));
					if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
					{
						@out.exp = new Wire(@out.name + "_exp", this);
						let(@out.exp, mod_wire(in1.exp));
					}
				}
				else
				{
					diff1 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
					adj1 = shift_right("adj1", "1", simple(in1.man), diff1);
					diff2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
					adj2 = shift_right("adj2", "2", simple(in2.man), diff2);
					wk = if_sgn("adj1s", diff2, adj1, in1.man);
					wl = if_sgn("adj2s", diff1, adj2, in2.man);
					sub(@out.man, mod_wire(wk), mod_wire(wl));
					@out.exp = new Wire(@out.name + "_exp", this);
					if_sgn(@out.exp, diff2, in2.exp, in1.exp);
				}
			}
			else if (in1.certain && !in2.certain)
			{
				// When only in1 is certain, in2's man is shifted left by exp2 - exp1, and the
				// result takes in1's exp.
				diff1 = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
				wn = shift_left("adj2", "2", simple(in2.man), diff1);
				sub(@out.man, mod_wire(in1.man), mod_wire(wn));
				if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0))
				{
					@out.exp = new Wire(@out.name + "_exp", this);
					let(@out.exp, mod_wire(in1.exp));
				}
			}
			else if (!in1.certain && in2.certain)
			{
				diff2 = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
				wo = shift_left("adj1", "1", simple(in1.man), diff2);
				sub(@out.man, mod_wire(wo), mod_wire(in2.man));
				if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0))
				{
					@out.exp = new Wire(@out.name + "_exp", this);
					let(@out.exp, mod_wire(in2.exp));
				}
			}
			// The result's of is built from in1.of together with in2.uf, not in2.of. The folding
			// and OR rules otherwise match those in add.
			if (((in1.of != null && (in1.of.width != 0 || in1.of.bias != 0) ||
				 (in2.uf != null && (in2.uf.width != 0 || in2.uf.bias != 0)))))
			{
				// A flag whose range excludes zero is surely set, which makes the crossed of
				// result the constant 1.
				if ((in1.of != null && (in1.of.s_max < 0 || in1.of.s_min > 0)) ||
					(in2.uf != null && (in2.uf.s_max < 0 || in2.uf.s_min > 0)))
				{
					@out.of = new Wire(@out.name + "_of", true, 0, 0, 1, this);
				}
				else
				{
					@out.of = new Wire(@out.name + "_of", true, 0, 1, 0, this);
					if (in1.of == null || (in1.of.width == 0 && in1.of.bias == 0))
					{
						let(@out.of, mod_wire(in2.uf));
					}
					else if (in2.uf == null || (in2.uf.width == 0 && in2.uf.bias == 0))
					{
						let(@out.of, mod_wire(in1.of));
					}
					else
					{
						or(@out.of, in1.of, in2.uf);
					}
				}
			}
			// The crossing is mirrored for uf, which is built from in1.uf together with in2.of.
			if (((in1.uf != null && (in1.uf.width != 0 || in1.uf.bias != 0)) ||
				(in2.of != null && (in2.of.width != 0 || in2.of.bias != 0))))
			{
				if ((in1.uf != null && (in1.uf.s_max < 0 || in1.uf.s_min > 0)) ||
					(in2.of != null && (in2.of.s_max < 0 || in2.of.s_min > 0)))
				{
					@out.uf = new Wire(@out.name + "_uf", true, 0, 0, 1, this);
				}
				else
				{
					@out.uf = new Wire(@out.name + "_uf", true, 0, 1, 0, this);
					if (in1.uf == null || (in1.uf.width == 0 && in1.uf.bias == 0))
					{
						let(@out.uf, mod_wire(in2.of));
					}
					else if (in2.of == null || (in2.of.width == 0 && in2.of.bias == 0))
					{
						let(@out.uf, mod_wire(in1.uf));
					}
					else
					{
						or(@out.uf, in1.uf, in2.of);
					}
				}
			}
			// As in add, nan ORs both inputs' nan wires with the crossed of and uf already built
			// for @out.
			if (_eiviron.nan_wire)
			{
				ors = new OrNodes();
				ors.Add(in1.nan);
				ors.Add(in2.nan);
				ors.Add(@out.of, @out.uf);
				@out.nan = this.ors(@out.name + "_nan", ors);
			}
		}
	}
}
