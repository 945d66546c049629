/*
 * Builds circuit graphs for division, normalization, shifting, flag merging and unary operations.
 * The graphs are made of wires, mod-wire operands and links, where a link carries a man wire, an
 * exp wire and optional of, uf and nan flag wires. Each builder creates named intermediate wires,
 * joins them with node helpers such as sub, add, mpx, let and mod_node, and writes its final
 * result into output wires or links supplied by the caller. Many builders first call simple to get
 * a copy of a wire with its bias folded into its value. Several unary helpers store the wire they
 * build on a field of the input wire and return that stored wire on later calls. Exponent and flag
 * wires that end up with zero width and zero bias are reset to null.
 */
using Microsoft.Win32.SafeHandles;
using System;
using System.Windows.Forms;
using BELVIFEN;

namespace BELVIFEN {
	using static Module1;
	using S = Link;
	using W = Wire;
	using M = ModWire;

	public partial class Module {
		#region Methods
		public void div_cc(S @out, S res, S num, S den) {
			W q = simple(num.man), d = simple(den.man), t, x;
			W e = null, m, f, g;
			// n and k are the operand widths without a sign bit. n sets the number of steps, and d
			// is scaled by n - 1 - i positions at step i.
			int n = q.width - (q.sd ? 1 : 0), k = d.width - (d.sd ? 1 : 0), i = 0;
			int p;
			if (!q.sd && !d.sd) {
				// With both operands unsigned, the first step is a plain subtraction and produces
				// no quotient bit, so t starts null.
				e = sub($"num_{0}", mod_wire(q), mod_wire(d, n - 1));
				t = null;
			}
			else {
				// For signed operands, both the difference and the sum are built, and g, the XOR
				// of the two signs, picks between them. When the signs differ, mpx takes the sum.
				m = sub($"dif_0", mod_wire(q), mod_wire(d, n - 1));
				f = add($"sum_0", mod_wire(q), mod_wire(d, n - 1));
				g = exor_flag($"cond_0", mod_sgn(q), false, mod_sgn(d), false);
				e = mpx($"num_0", mod_true(simple(g)), mod_wire(f), mod_wire(m));
				t = let($"q_0", mod_wire(simple(g)));
				// The first quotient bit is given the range -1..0 instead of 0..1.
				t.set_prop(true, -1L, 0L, 0L);
			}
			// Each step works on the previous remainder e, so steps must stay in order. Each
			// comparison flag g is appended to the quotient built so far.
			for (i = 1; i < n; i++) {
				m = sub($"dif_{i}", mod_wire(e), mod_wire(d, n - i - 1));
				f = add($"sum_{i}", mod_wire(e), mod_wire(d, n - i - 1));
				g = exor_flag($"cond_{i}", mod_sgn(e), false, mod_sgn(d), false);
				e = mpx($"num_{i}", mod_true(g, 0, 0), mod_wire(f), mod_wire(m));
				t = concat_flag($"q_{i}", mod_wire(t), g, true);
				// The partial remainder's range is bounded by a p-bit signed range. For example,
				// n=8, k=4, i=1 gives p=12.
				p = n + k - i + 1;
				e.set_prop(true, Uty.sigmin(p), Uty.sigmax(p), 0L);
			}
			W u;
			W e1;
			// A signed divisor gets one extra quotient bit from the final remainder, and sgn(d) is
			// added to the quotient as a correction.
			if (d.sd) {
				e1 = exor_flag($"cond_{n}", mod_sgn(e), false, mod_sgn(d), false);
				u = concat_flag($"q_{n}", mod_wire(t), e1, true);
				add(@out.man, mod_wire(u), mod_sgn(d));
				// Inside this branch d.sd is true, so this condition holds only for an unsigned
				// numerator.
				if (!q.sd || !d.sd) {
					@out.man.maximum = u.maximum;
				}
			}
			else {
				// With an unsigned divisor, the last quotient bit comes from the sign of the final
				// remainder.
				concat_flag(@out.man, mod_wire(t), sgn(e), true);
			}
			// A negative final remainder is corrected here. With an unsigned divisor it becomes e
			// + d. With a signed divisor it becomes e - d or e + d, chosen by sgn(d).
			x = add("sum_r", mod_wire(e), mod_wire(d));
			W b;
			if (d.sd) {
				b = sub("dif_r", mod_wire(e), mod_wire(d));
				W o = mpx("adj_r", mod_sgn(d), mod_wire(b), mod_wire(x));
				mpx(res.man, mod_sgn(e), mod_wire(o), mod_wire(e));
			}
			else {
				mpx(res.man, mod_sgn(e), mod_wire(x), mod_wire(e));
			}
			// The remainder range is 0..max|d|-1. For example, d in -5..3 gives res in 0..4.
			long max = (Math.Abs(d.minimum) > Math.Abs(d.maximum) ? Math.Abs(d.minimum) : Math.Abs(d.maximum));
			res.man.set_prop(true, 0L, max - 1, 0L);
			// The remainder keeps num's exponent, while the quotient exponent is num.exp -
			// den.exp.
			res.exp = new_wire(res.name + "_exp");
			let(res.exp, mod_wire(num.exp));
			if (res.exp == null || (res.exp.width == 0 && res.exp.bias == 0)) res.exp = null;
			@out.exp = new_wire(@out.name + "_exp");
			sub(@out.exp, mod_wire(num.exp), mod_wire(den.exp));
			if (@out.exp == null || (@out.exp.width == 0 && @out.exp.bias == 0)) @out.exp = null;
		}

		public W norm_us(S @out, S in1, W cnt, string str) {
			W d = null;
			int e, i;
			W n = null;
			M q = null, t = null;
			W x = null, aa = null;
			W bb = null;
			W bd = null;
			W be = null, bf = null;
			M bg = null;
			W bh = null;
			if (@out.exp == null) {
				@out.exp = new_wire(@out.name + "_exp");
			}
			d = simple(in1.man);
			// Stages shift by 2^(k-1) down to 1. For example, k=4 gives stages of 8, 4, 2 and 1,
			// which can cover up to 15 positions in total.
			int k = Uty.log2(d.width - 1);
			bool z = d.sd;
			bool qq = cnt != null;
			x = in1.exp;
			n = cnt;
			// Only the last stage (e = 0) writes into @out.man and @out.exp. Earlier stages write
			// into new wires named after str and e.
			for (e = k - 1; e >= 0; e = e - 1) {
				if (e != 0)
					aa = new_wire($"{str}mb{e}");
				else
					aa = @out.man;
				if (e != 0)
					bb = new_wire($"{str}eb{e}");
				else
					bb = @out.exp;
				if (qq)
					bd = new_wire($"{str}cb{e}");
				else
					bd = null;
				i = (int)pow(2, e);
				bf = add($"{str}ib{e}", mod_wire(x), mod_wire((long)(-i)));
				if (qq)
					bh = add($"{str}jb{e}", mod_wire(n), mod_wire((long)(-i)));
				else
					bh = null;
				// For a signed mantissa, the stage keeps d only when its top i+1 bits are not all
				// equal, meaning their reduction-OR is set and their reduction-AND is clear.
				// Otherwise those bits are sign copies and the shift happens.
				if (z) {
					bg = mod_wire(d, i + 1 - d.width);
					bg.set_redor();
					t = mod_wire(d, i + 1 - d.width);
					t.set_redand();
					t.invert_not();
					be = and_flag($"{str}ob{e}", bg, false, t, false);
					// mpx takes the unshifted d when the stage's flag is true, and the version
					// shifted by i otherwise. The exponent and count multiplexers use the same
					// flag so all three stay in step.
					mpx(aa, mod_true(be), mod_s_wire(d), mod_s_wire(d, -i, i));
					mpx(bb, mod_true(be), mod_s_wire(x), mod_s_wire(bf));
					if (qq)
						mpx(bd, mod_true(be), mod_s_wire(n), mod_s_wire(bh));
				}
				else {
					// For an unsigned mantissa, the flag is the reduction-OR of the top i bits: if
					// any of them is set, no shift happens.
					q = mod_wire(d, i - d.width);
					q.set_redor();
					mpx(aa, q, mod_s_wire(d), mod_s_wire(d, -i, i));
					mpx(bb, ModWire.dup(q), mod_s_wire(x), mod_s_wire(bf));
					if (qq)
						mpx(bd, ModWire.dup(q), mod_s_wire(n), mod_s_wire(bh));
				}
				// Each stage's outputs become the next stage's inputs.
				if (e != 0) {
					d = aa;
					x = bb;
					n = bd;
				}
				else
					n = bd;
			}
			return n;
		}

		public void norm_us(S @out, S @in, string str) {
			W d = null;
			int e, i;
			W n = null;
			M q = null, t = null;
			W aa = null;
			M ba = null;
			W bb = null, bc = null;
			W bd = null;
			if (@out.exp == null) {
				@out.exp = new_wire(@out.name + "_exp");
			}
			d = simple(@in.man);
			int k = Uty.log2(d.width - 1);
			bool z = d.sd;
			n = @in.exp;
			// The stages run from the largest shift down to 1, and each one feeds the next through
			// d and n.
			for (e = k - 1; e >= 0; e = e - 1) {
				if (e != 0)
					bb = new_wire($"{str}ma{e}");
				else
					bb = @out.man;
				if (e != 0)
					bd = new_wire($"{str}ea{e}");
				else
					bd = @out.exp;
				i = (int)pow(2, e);
				aa = add($"{str}ia{e}", mod_wire(n), mod_wire((long)(-i)));
				if (z) {
					ba = mod_wire(d, i + 1 - d.width);
					ba.set_redor();
					t = mod_wire(d, i + 1 - d.width);
					t.set_redand();
					t.invert_not();
					bc = and_flag($"{str}ca{e}", ba, false, t, false);
					mpx(bb, mod_true(bc), mod_s_wire(d), mod_s_wire(d, -i, i));
					mpx(bd, mod_true(bc), mod_s_wire(n), mod_s_wire(aa));
				}
				else {
					q = mod_wire(d, i - d.width);
					q.set_redor();
					mpx(bb, q, mod_s_wire(d), mod_s_wire(d, -i, i));
					mpx(bd, ModWire.dup(q), mod_s_wire(n), mod_s_wire(aa));
				}
				if (e != 0) {
					d = bb;
					n = bd;
				}
			}
		}

		/// <summary>
		/// Returns whichever of w1 and w2 is larger. When the two ranges cannot overlap, the choice
		/// is made statically and no logic is built.
		/// </summary>
		public W sel_max(string name, W w1, W w2) {
			W o;
			W d = null;
			// For example, w1.s_min = 10 and w2.s_max = 5 returns w1 directly. Otherwise the sign
			// of w1 - w2 selects w2 when the difference is negative.
			if (w1.s_min > w2.s_max) o = w1;
			else if (w2.s_min > w1.s_max) o = w2;
			else {
				d = sub(name + "_chk", mod_wire(w1), mod_wire(w2));
				o = mpx(name, mod_sgn(d), mod_wire(w2), mod_wire(w1));
			}
			return o;
		}

		/// <summary>
		/// Mirrors sel_max: a static choice for ranges that cannot overlap, otherwise the sign of
		/// w1 - w2 selects w1 when w1 is smaller.
		/// </summary>
		public W sel_min(string name, W w1, W w2) {
			W o;
			W d = null;
			if (w1.s_min > w2.s_max) o = w2;
			else if (w2.s_min > w1.s_max) o = w1;
			else {
				d = sub(name + "_chk", mod_wire(w1), mod_wire(w2));
				o = mpx(name, mod_sgn(d), mod_wire(w1), mod_wire(w2));
			}
			return o;
		}

		/// <summary>
		/// Scales the mantissa by a constant -cnt positions and adds cnt to the exponent. For
		/// example, cnt = 3 shifts the mantissa by -3 and raises the exponent by 3.
		/// </summary>
		public void reduce(S @out, S in1, int cnt) {
			let(@out.man, mod_wire(simple(in1.man), -cnt));
			if (@out.exp == null) {
				@out.exp = new_wire(@out.name + "_exp");
			}
			add(@out.exp, mod_wire(in1.exp), mod_wire((long)cnt, true));
		}

		public void reduce(S @out, S in1, W cnt, string name) {
			int e;
			W q = null, k = null;
			W m = null;
			W s, t, x;
			W @as = null;
			t = null;
			if (@out.exp == null) {
				@out.exp = new_wire(@out.name + "_exp");
			}
			// A missing count, or one that is constant zero, simply copies in1. A constant count
			// (width 0) uses its bias as the shift.
			if (cnt == null || (cnt.width == 0 && cnt.bias == 0)) {
				let(@out, in1);
			}
			else if (cnt.width == 0) {
				let(@out.man, mod_wire(in1.man, -(int)cnt.bias));
				add(@out.exp, mod_wire(in1.exp), mod_wire(cnt.bias));
			}
			else {
				q = simple(cnt);
				k = simple(in1.man);
				m = in1.exp;
				// A stage is built for each bit of the count, from the top bit down, with weight p
				// = 2^e. A set bit shifts by -p and adds p to the exponent.
				for (e = q.width - 1; e >= 0; e--) {
					long p = Uty.exp2(e);
					if (e != 0)
						@as = new_wire($"{name}m{e}");
					else
						@as = @out.man;
					if (e != 0)
						x = new_wire($"{name}e{e}");
					else
						x = @out.exp;
					// The top bit of a signed count weighs -p, so it shifts the other way and
					// subtracts p. For example, the 4-bit count 1101 (-3) gives +8, then -4, then
					// -1: a net shift of +3 with the exponent lowered by 3.
					if (q.sd && e == q.width - 1) {
						mpx(@as, mod_bit(q, e), mod_wire(k, (int)p), mod_wire(k));
						s = sub($"{name}a{e}", mod_wire(m), mod_wire(p));
						mpx(x, mod_bit(q, e), mod_wire(s), mod_wire(m));
					}
					else {
						mpx(@as, mod_bit(q, e), mod_wire(k, (int)-p), mod_wire(k));
						t = add($"{name}a{e}", mod_wire(m), mod_wire(p));
						mpx(x, mod_bit(q, e), mod_wire(t), mod_wire(m));
					}
					// Each stage feeds the next, and the last stage writes directly into @out.
					if (e != 0) {
						k = @as;
						m = x;
					}
				}
			}
			if (@out.exp == null || (@out.exp.width == 0 && @out.exp.bias == 0)) @out.exp = null;
		}
		public void mul_flags(S @out, S in1) {
			if (in1.of != null) {
				if (@out.of == null) {
					@out.of = new_wire(@out.name + "_of");
				}
				let(@out.of, mod_wire(in1.of));
			}
			if (in1.uf != null) {
				if (@out.uf == null) {
					@out.uf = new_wire(@out.name + "_uf");
				}
				let(@out.uf, mod_wire(in1.uf));
			}
			if (in1.nan != null) {
				if (@out.nan == null) {
					@out.nan = new_wire(@out.name + "_nan");
				}
				let(@out.nan, mod_wire(in1.nan));
			}
		}

		/// <summary>
		/// Derives the of, uf and nan wires of a product from the flags of its two inputs. Pairs
		/// where the flags agree go to of, and pairs where they differ go to uf.
		/// </summary>
		public void mul_flags(S @out, S in1, S in2) {
			W p, q, a, b, t, e1, e2, c, n, d;
			W nan1, nan2;
			W tmp = null;
			W abnan = null, nan = null;
			OrNodes of = null, uf = null, nan0 = null;
			p = null; q = null; a = null; b = null; t = null; tmp = null;
			e1 = null; e2 = null; nan1 = null; nan2 = null;
			d = null;
			c = null;

			// tmp and abnan collect in1's abnormal flags. abnan also includes nan when a separate
			// nan wire is in use.
			tmp = or_flag($"ov1", mod_true(in1.of), false, mod_true(in1.uf), false);
			if (_eiviron.nan_wire)
				abnan = or_flag($"ab1", mod_true(tmp), false, mod_true(in1.nan), false);
			else
				abnan = tmp;
			// For a certain input, c is built from man and abnan. Otherwise e1 is built from man
			// and tmp, and e1 is later paired with in2's flags for the nan terms.
			if (in1.certain) {
				c = and_flag($"z1", mod_true(in1.man), true, mod_true(abnan), true);
				e1 = null;
			}
			else {
				c = null;
				e1 = and_flag($"e1", mod_true(in1.man), true, mod_true(tmp), true);
			}
			t = or_flag($"ov2", mod_true(in2.of), false, mod_true(in2.uf), false);
			if (_eiviron.nan_wire)
				abnan = or_flag($"ab2", mod_true(t), false, mod_true(in2.nan), false);
			else
				abnan = t;
			if (in2.certain) {
				q = and_flag($"z2", mod_true(in2.man), true, mod_true(abnan), true);
				e2 = null;
			}
			else {
				q = null;
				e2 = and_flag($"e2", mod_true(in2.man), true, mod_true(t), true);
			}
			// p is handed to each OrNodes set through Sub before any terms are added.
			p = or_flag($"z12", mod_true(c), false, mod_true(q), false);
			// a and b split in1 by the sign of its mantissa, gated by its of and uf wires. They
			// matter only when in2 can carry of or uf, so they stay null otherwise.
			if (in2.of != null || in2.uf != null) {
				b = and_flag($"n1", mod_sgn(in1.man), false, mod_true(in1.of), true);
				a = and_flag($"p1", mod_sgn(in1.man), true, mod_true(in1.uf), true);
			}
			else {
				a = null;
				b = a;
			}
			if (in1.of != null || in1.uf != null) {
				d = and_flag($"n2", mod_sgn(in2.man), false, mod_true(in2.of), true);
				n = and_flag($"p2", mod_sgn(in2.man), true, mod_true(in2.uf), true);
			}
			else {
				n = null;
				d = n;
			}
			// Without a separate nan wire, an input's nan state is read as of and uf both being
			// set.
			if (_eiviron.nan_wire) {
				nan1 = in1.nan;
				nan2 = in2.nan;
			}
			else {
				nan1 = and_flag($"nan1", mod_true(in1.of), false, mod_true(in1.uf), false);
				nan2 = and_flag($"nan2", mod_true(in2.of), false, mod_true(in2.uf), false);
			}
			// Each OrNodes set collects product terms through Add, and ors turns the set into one
			// named wire.
			of = new OrNodes();
			uf = new OrNodes();
			nan0 = new OrNodes();
			of.Sub(p);
			uf.Sub(p);
			nan0.Sub(p);
			nan0.Add(in1.of, e2);
			nan0.Add(in1.uf, e2);
			nan0.Add(in2.of, e1);
			nan0.Add(in2.uf, e1);
			nan0.Add(nan1);
			nan0.Add(nan2);
			// When no nan wire exists, the nan result is added to both of and uf instead, matching
			// how nan1 and nan2 are read.
			if (_eiviron.nan_wire)
				@out.nan = ors($"{@out.name}_nan", nan0);
			else
				nan = ors("nan", nan0);

			// Like pairings (of with of, uf with uf) and matching sign terms feed of.
			of.Add(in1.of, n);
			of.Add(in1.uf, d);
			of.Add(a, in2.of);
			of.Add(b, in2.uf);
			of.Add(in1.of, in2.of);
			of.Add(in1.uf, in2.uf);
			of.Add(nan);
			@out.of = ors($"{@out.name}_of", of);

			// Mixed pairings feed uf.
			uf.Add(in1.uf, n);
			uf.Add(in1.of, d);
			uf.Add(b, in2.of);
			uf.Add(a, in2.uf);
			uf.Add(in1.uf, in2.of);
			uf.Add(in1.of, in2.uf);
			uf.Add(nan);
			@out.uf = ors($"{@out.name}_uf", uf);
			// Flag wires that reduce to constant zero are dropped to null.
			if (@out.of == null || (@out.of.width == 0 && @out.of.bias == 0)) @out.of = null;
			if (@out.uf == null || (@out.uf.width == 0 && @out.uf.bias == 0)) @out.uf = null;
			if (@out.nan == null || (@out.nan.width == 0 && @out.nan.bias == 0)) @out.nan = null;
		}

		public void shift_out(S @out, S in1, W in2, string name) {
			int i, k, q;
			S t = null;
			W e;
			W m = null;
			S n = null;
			// A mantissa with a bias is first replaced by a temporary link that holds its simple
			// form.
			if (in1.man.bias != 0) {
				t = new S($"s_{in1.name}", this);
				t.man = simple(in1.man);
				t.exp = in1.exp;
			}
			else {
				t = in1;
			}
			// Stages that are not narrower than the current count width are skipped. Each stage
			// replaces e with the reduced count m.
			e = abs(in2);
			int s = Uty.log2(e.width) - 1;
			for (i = s; i >= 0; i--) {
				k = (int)Uty.exp2(i);
				q = e.width;
				if (k >= q)
					continue;
				if (i != 0)
					n = new S($"l_{name}{i}", this);
				else
					n = @out;
				n.exp = new_wire(n.name + "_exp");
				m = new_wire($"m_{name}{i}");
				// The same mod_true(e, q - k, 0) select drives the count, mantissa and exponent
				// multiplexers, so all three stay in step.
				mpx(m, mod_true(e, q - k, 0), mod_wire(e, -k), mod_wire(e, q - k, 0));
				mpx(n.man, mod_true(e, q - k, 0), mod_wire(t.man, -k), mod_wire(t.man, q - k, 0));
				W p = add($"a_{name}{i}", mod_wire(t.exp), mod_wire((long)k, true));
				mpx(n.exp, mod_true(e, q - k, 0), mod_wire(p), mod_wire(t.exp));
				e = m;
				t = n;
			}
		}

		/// <summary>
		/// Builds a one-bit logical NOT of wire and links the two wires to each other, so later
		/// calls in either direction return the stored wire.
		/// </summary>
		public W not(W wire) {
			W o;
			W w = null;
			M m = null;
			if (wire == null) o = null;
			else if (wire.not != null) o = wire.not;
			else {
				if (wire.width > 1) {
					_list.Add("*** warning(not): width > 1");
				}
				// A wire that is constant zero gives constant 1 (bias 1). A wire whose range
				// excludes zero gives constant 0. Only other wires get an inverting node.
				if (wire == null || (wire.width == 0 && wire.bias == 0)) {
					w = new W($"not_{wire.name}", wire.certain, 0L, 0L, 1L, this);
				}
				else {
					if (wire != null && (wire.s_max < 0 || wire.s_min > 0)) {
						w = new W($"not_{wire.name}", wire.certain, 0L, 0L, 0L, this);
					}
					else {
						w = new W($"not_{wire.name}", wire.certain, 0L, 1L, 0L, this);
						m = mod_wire(wire);
						m.invert_not();
						let(w, m);
					}
				}
				wire.not = w;
				w.not = wire;
				o = w;
			}
			return o;
		}

		/// <summary>
		/// Builds the negation of wire and stores it both ways. The range is mirrored: for example,
		/// min -3, max 5, bias 2 becomes min -5, max 3, bias -2.
		/// </summary>
		public W neg(W wire) {
			W o;
			M m = null;
			if (wire == null) o = null;
			else if (wire.neg != null) o = wire.neg;
			else {
				long max = -wire.minimum;
				long min = -wire.maximum;
				long bias = -wire.bias;
				wire.neg = new W($"neg_{wire.name}", wire.certain, min, max, bias, this);
				// A width-0 wire is a pure constant, so the negated bias is enough and no node is
				// built.
				if (wire.width != 0) {
					m = mod_wire(wire);
					m.lc_chk(_list, "neg");
					m.invert_neg();
					let(wire.neg, m);
				}
				wire.neg.neg = wire;
				o = wire.neg;
			}
			return o;
		}

		/// <summary>
		/// Returns a 0/1 sign wire. Ranges that are entirely non-negative or entirely negative give
		/// constants that are not stored on the wire.
		/// </summary>
		public W sgn(W wire) {
			W o = null;
			M m = null;
			if (wire == null) o = null;
			else if (wire.sgn != null) o = wire.sgn;
			else {
				if (wire.s_min >= 0)
					o = new W($"sgn_{wire.name}", true, 0L, 0L, 0L, this);
				else if (wire.s_max < 0)
					o = new W($"sgn_{wire.name}", true, 0L, 0L, 1L, this);
				else {
					// Otherwise the sign is the top bit of the simple form, taken by offsetting it
					// by 1 - width. The result is stored in wire.sgn.
					m = mod_wire(simple(wire), 0, 1 - simple(wire).width);
					wire.sgn = new W($"sgn_{wire.name}", true, 0L, 1L, 0L, this);
					let(wire.sgn, m);
					wire.sgn.set_prop(true, 0L, 1L, 0L);
					o = wire.sgn;
				}
			}
			return o;
		}

		/// <summary>
		/// Builds the zero test for a link and stores it in link._zero. The mantissa test is
		/// combined with the over(link) wire when of or uf exist, and with nan when a nan wire is
		/// in use.
		/// </summary>
		public W zero(S link) {
			W o;
			W t0 = null, t1 = null;
			W t2 = null;
			W r = null;
			o = null;

			if (link._zero != null) t2 = link._zero;
			else {
				t0 = zero(link.man);
				if (link.of == null && link.uf == null)
					t1 = t0;
				else {
					t1 = and_flag("", t0, false, over(link), true);
				}
				o = t1;
				if (_eiviron.nan_wire && link.nan != null)
					r = and_flag("", o, false, link.nan, true);
				else
					r = o;
				link._zero = r;
				t2 = link._zero;
			}
			return t2;
		}
		/// <summary>
		/// Returns a 1-bit wire that is set when wire equals zero. A wire that is constant zero
		/// gives constant 1, and a range without zero gives constant 0. Only the general case is
		/// stored in wire.zero.
		/// </summary>
		public W zero(W wire) {
			W o;
			W v = null;
			M m = null;
			if (wire.zero != null) o = wire.zero;
			else if (wire == null || (wire.width == 0 && wire.bias == 0)) {
				o = new W($"z_{wire.name}", true, 0L, 0L, 1L, this);
			}
			else {
				if (wire != null && (wire.s_max < 0 || wire.s_min > 0)) {
					o = new W($"z_{wire.name}", true, 0L, 0L, 0L, this);
				}
				else {
					// The general case inverts the reduction-OR of all bits of the bias-free form.
					v = simple(wire);
					m = mod_wire(v, 0, 0);
					m.set_redor();
					m.invert_not();
					wire.zero = new W($"z_{wire.name}", this);
					let(wire.zero, m);
					wire.zero.set_prop(true, 0L, 1L, 0L);
					o = wire.zero;
				}
			}
			return o;
		}

		/// <summary>
		/// Returns a version of wire whose minimum is 0, with the old minimum moved into its bias
		/// so the represented value stays the same.
		/// </summary>
		public W unsig(W wire) {
			W o;
			if (wire == null) o = null;
			else if (wire.minimum == 0) o = wire;
			else if (wire.unsig != null) o = wire.unsig;
			else {
				// For example, min -4, max 3, bias 0 gives a stored range of 0..7 with bias -4,
				// computed as wire minus -4.
				wire.unsig = new_wire("u_" + wire.name, wire.certain, 0L, wire.maximum - wire.minimum, wire.bias + wire.minimum);
				wire.unsig.base_wire = wire.base_wire;
				if (wire.width != 0)
					mod_node(Node.SUB, wire.unsig, mod_wire(wire), mod_wire(wire.minimum));
				o = wire.unsig;
			}
			return o;
		}

		public void simple(W @out, W wire, long adj) {
			if (@out == null) {
				_list.Add($"*** warning(simple): out is null on wire({wire})");
				@out = tmp_wire();
			}
			if (adj == 0) {
				simple(@out, wire);
			}
			else if (wire == null) {
				@out.set_prop(true, adj, adj, 0);
				mod_node(Node.LET, @out, mod_wire(adj, true));
				@out.set_prop(true, adj, adj, 0);
			}
			else {
				// b is the total constant. For example, bias 3 plus adj 2 gives an ADD of 5 and a
				// range shifted by 2. A zero b with width 0 leaves @out as constant 0.
				long b = wire.bias + adj;
				if (wire.width == 0 && b == 0) {
					@out.set_prop(wire.certain, 0L, 0L, 0L);
				}
				else if (wire.width == 0) {
					mod_node(Node.LET, @out, mod_wire(b));
					@out.set_prop(wire.certain, b, b, 0L);
				}
				else if (b == 0) {
					mod_node(Node.LET, @out, mod_wire(wire));
					@out.set_prop(wire.certain, wire.minimum, wire.maximum, 0L);
					@out.base_wire = wire.base_wire;
				}
				else {
					mod_node(Node.ADD, @out, mod_wire(wire), mod_wire(b, wire.certain), "simple 4");
					@out.set_prop(wire.certain, wire.s_min + adj, wire.s_max + adj, 0L);
					@out.base_wire = wire.base_wire;
				}
			}
		}

		/// <summary>
		/// Like the overload that takes an output wire, but builds a new wire called name. It
		/// returns null when the result is constant zero.
		/// </summary>
		public W simple(string name, W wire, long adj) {
			W o;
			W w = null;
			if (adj == 0)
				o = simple(wire);
			else {
				w = new_wire(name);
				if (wire == null) {
					w.set_prop(true, adj, adj, 0);
					mod_node(Node.LET, w, mod_wire(adj, true));
					w.set_prop(true, adj, adj, 0);
				}
				else {
					long b = wire.bias + adj;
					if (wire.width == 0 && b == 0) {
						return null;
					}
					else if (wire.width == 0) {
						w.set_prop(wire.certain, b, b, 0L);
						mod_node(Node.LET, w, mod_wire(b));
						w.set_prop(wire.certain, b, b, 0L);
					}
					else if (b == 0) {
						w.set_prop(wire.certain, wire.minimum, wire.maximum, 0L);
						mod_node(Node.LET, w, mod_wire(wire));
						w.set_prop(wire.certain, wire.minimum, wire.maximum, 0L);
						w.base_wire = wire.base_wire;
					}
					else {
						w.set_prop(wire.certain, wire.s_min + adj, wire.s_max + adj, 0L);
						mod_node(Node.ADD, w, mod_wire(wire), mod_wire(b, wire.certain), "simple 3");
						w.set_prop(wire.certain, wire.s_min + adj, wire.s_max + adj, 0L);
						w.base_wire = wire.base_wire;
					}
				}
				o = w;
			}
			return o;
		}

		/// <summary>
		/// Returns a copy of mod_in whose wire is replaced by its bias-free form, with
		/// set_wire_values refreshing the copied values. Null input, or a mod wire with no wire, is
		/// returned as is.
		/// </summary>
		public M simple(M mod_in) {
			M o;
			M m = null;
			if (mod_in == null) o = null;
			else if (mod_in.wire == null) o = mod_in;
			else {
				m = dup(mod_in);
				m.wire = simple(mod_in.wire);
				m.set_wire_values();
				o = m;
			}
			return o;
		}

		public void simple(W @out, W wire) {
			if (@out == null) {
				_list.Add($"*** warning(simple): out is null on wire({wire})");
				@out = tmp_wire();
			}
			if (wire == null) {
				@out.set_prop(true, 0, 0, 0);
			}
			else {
				if (wire.bias == 0) {
					@out.set_prop(wire.certain, wire.minimum, wire.maximum, 0L);
					mod_node(Node.LET, @out, mod_wire(wire));
					@out.base_wire = wire.base_wire;
				}
				else {
					if (wire.simple == null) {
						wire.simple = new_wire($"s_{wire.name}");
						wire.simple.base_wire = wire.base_wire;
						if (wire.width != 0) {
							wire.simple.set_prop(wire.certain,
							wire.minimum + wire.bias, wire.maximum + wire.bias, 0L);
							mod_node(Node.ADD, wire.simple, mod_wire(wire), mod_wire(wire.bias, wire.certain));
						}
						else {
							wire.simple.set_prop(wire.certain, wire.bias, wire.bias, 0L);
							mod_node(Node.LET, wire.simple, mod_wire(wire.bias, wire.certain));
						}
					}
					@out.set_prop(wire.simple.certain,
					wire.simple.minimum, wire.simple.maximum, 0L);
					mod_node(Node.LET, @out, mod_wire(wire.simple));
					@out.base_wire = wire.base_wire;
				}
			}
		}

		/// <summary>
		/// Returns link itself when its mantissa has no bias. Otherwise it returns a new link with
		/// a simple mantissa that shares the exp, of, uf and nan wires.
		/// </summary>
		public S simple(S link) {
			S o;
			S v = null;
			if (link.man.bias == 0) o = link;
			else {
				v = new S($"s_{link.name}", this);
				v.man = simple(link.man);
				v.exp = link.exp;
				v.of = link.of;
				v.uf = link.uf;
				v.nan = link.nan;
				o = v;
			}
			return o;
		}

		/// <summary>
		/// Returns a wire equal in value to wire but with bias 0, stored in wire.simple. For
		/// example, range 0..7 with bias 3 gives s_ with range 3..10; a width-0 wire becomes the
		/// constant bias. A null wire is reported in _list and gives null.
		/// </summary>
		public W simple(W wire) {
			W o;
			if (wire == null) {
				_list.Add($"*** error(simple): wire is null. module({name})");
				o = null;
			}
			else if (wire.bias == 0) o = wire;
			else if (wire.simple != null) o = wire.simple;
			else {
				wire.simple = new W($"s_{wire.name}", this);
				wire.simple.base_wire = wire.base_wire;
				if (wire.width != 0) {
					wire.simple.set_prop(wire.certain,
					wire.minimum + wire.bias, wire.maximum + wire.bias, 0L);
					mod_node(Node.ADD, wire.simple, mod_wire(wire), mod_wire(wire.bias, wire.certain));
					o = wire.simple;
				}
				else {
					wire.simple.set_prop(wire.certain, wire.bias, wire.bias, 0L);
					mod_node(Node.LET, wire.simple, mod_wire(wire.bias, wire.certain));
					o = wire.simple;
				}
			}
			return o;
		}
		/// <summary>
		/// Builds the absolute value of a signed wire, stored on both wire and its simple form.
		/// Unsigned wires return their simple form without building a node.
		/// </summary>
		public W abs(W wire) {
			W o;
			M m = null;
			if (wire == null) o = null;
			else if (simple(wire).sd == false) o = simple(wire);
			else if (wire.abs != null) o = wire.abs;
			else {
				long min, max, simple_max, simple_min, simple_bias;

				// The upper bound is the larger magnitude of the two ends, and the lower bound is
				// 0. For example, -6..4 gives 0..6.
				if (simple(wire).maximum >= 0)
					simple_max = simple(wire).maximum;
				else
					simple_max = -simple(wire).maximum;
				if (simple(wire).minimum >= 0)
					simple_min = simple(wire).minimum;
				else
					simple_min = -simple(wire).minimum;
				if (simple_max > simple_min)
					if (simple(wire).maximum >= 0)
						max = simple(wire).maximum;
					else
						max = -simple(wire).maximum;
				else
					if (simple(wire).minimum >= 0)
					max = simple(wire).minimum;
				else
					max = -simple(wire).minimum;
				min = 0;
				if (simple(wire).bias >= 0)
					simple_bias = simple(wire).bias;
				else
					simple_bias = -simple(wire).bias;
				wire.abs = new W($"a_{wire.name}", wire.certain, min, max, simple_bias, this);
				simple(wire).abs = wire.abs;
				m = mod_wire(simple(wire));
				m.lc_chk(_list, "abs");
				m.invert_neg();
				// The top bit of the simple form selects between the negated operand and the
				// unchanged one.
				mod_node(Node.MPX, wire.abs, simple(wire).msb(), m, mod_wire(simple(wire)));
				o = wire.abs;
			}
			return o;
		}
		#endregion
	}
}
