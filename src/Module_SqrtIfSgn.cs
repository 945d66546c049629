/*
 * Builds hardware for a square root and for sign-controlled selection and shifting, by creating
 * Wire objects in a Module and joining them with let, add, sub, mpx, shr and shl. Both sqrt
 * overloads open a child module named _sqrt and bring the input Link into it. They then run one
 * add, subtract and select stage per result bit, derive the output exponent and the nan, uf and of
 * flag wires, and close the child with set_outlink and finish. The if_sgn overloads choose between
 * two values by the sign of cond, and fold to a constant or a plain copy when cond's range, or
 * width-0 inputs, already decide the result. shift_right and shift_left chain one shr or shl stage
 * per bit of in1, and fall back to a single fixed move when in1 is a constant.
 */
namespace BELVIFEN
{
	public partial class Module 
	{
        public void sqrt(Link outext, Link in1ext, int sqrt_width, int ln)
        {
            Module  d = null;
            Link    e = null, n = null;
            Wire    q, x = null;
            Wire    t = null, i = null, ax, @do, ey, ez;
            string  @as;
            int     ay;
            OrNodes at;

            @as = null;
            x = null;
            i = null;
            ax = null;
            ez = null;
            at = null;
            ey = null;
            // All wires below belong to the child module d, and ln is passed through to it.
            // Nothing reaches outext until set_outlink, after which finish closes d.
            d = new Module("_sqrt", this, _list, _eiviron, _errors, ln);
            e = d.make_inlink("in1", in1ext);
            n = new Link("out", this);
            q = new Wire(string.Format("x_in"), d);			

            // An odd exponent cannot be halved exactly, so the mantissa is moved by one place to
            // make the exponent even. With no exponent or a constant even one, x_in is the
            // mantissa as it is; with a constant odd one, it is the mantissa moved by one.
            if(e.exp == null || (e.exp.width == 0 && (e.exp.bias & 1) == 0)) {
                d.let(q, d.mod_wire(d.simple(e.man)));
            } else if(e.exp.width == 0 && (e.exp.bias & 1) != 0) {
                d.let(q, d.mod_wire(d.simple(e.man), 1));
            } else {
                // Here the exponent's parity is only known at run time, so a slice of the exponent
                // drives a multiplexer between the mantissa moved by one and the mantissa unmoved.
                d.mpx(q, d.mod_wire(d.simple(e.exp), 1-d.simple(e.exp).width, 0), d.mod_s_wire(e.man, 1), d.mod_s_wire(e.man, 0));
            }

            @do = null;
            // Example sqrt_width = 8: s_height = 8/2 - 1 = 3 and p_height = 3 - 8 = -5, so nine
            // passes run.
            int s_height = (sqrt_width)/2 - 1;
            int p_height = s_height - sqrt_width;
            // ay is log2 of the prepared input's s_max; it bounds the remainder ranges set in the
            // loop.
            ay = Uty.log2(q.s_max);
            int s;

            // Pass names come from s: s = 2 gives the suffix p2 and s = -3 gives m3, so the wires
            // read w_p2, d_p2, x_p2 and so on.
            for(s=s_height; s >= p_height; s--) {
                if(s < 0) {
                    @as = string.Format("m{0}", -s);
                } else {
                    @as = string.Format("p{0}", s);
                }

                // The trial value w is the partial root moved by 2 with a one added. On the first
                // pass @do is still null.
                t = d.add("w_"+@as, d.mod_wire(@do, 2), d.mod_wire(1, true));

                // For s >= 0 the trial is moved by 2s and subtracted from the remainder. For s < 0
                // the remainder is moved by 2 instead, so those passes work at a fixed scale.
                // Example s = 1: d = q - (w moved by 2).
                if(s >= 0)   {
                    x = d.sub("d_"+@as, d.mod_wire(d.simple(q)), d.mod_wire(t, s*2));
                } else {
                    x = d.sub("d_"+@as, d.mod_wire(d.simple(q), 2), d.mod_wire(t));
                }

                // The sign of the difference picks the next remainder: a negative difference keeps
                // the old remainder q, otherwise the difference x is kept. The maximum is then
                // capped and the minimum raised to at least 1 - maximum. Example ay = 8, s = 3:
                // the cap is Uty.exp2(3 + 1 + 4) = Uty.exp2(8).
                if(s >= 0) {
                    i = d.mpx("x_"+@as, d.mod_sgn(x), d.mod_s_wire(q), d.mod_s_wire(x));
                    i.maximum = ((Uty.exp2((s + 1) + (ay/2)) < (i.maximum)) ? Uty.exp2((s + 1) + (ay/2)) : (i.maximum));
                    i.minimum = (((1-i.maximum) > (i.minimum)) ? (1-i.maximum) : (i.minimum));

                } else if(s != p_height) {
                    // For s < 0 the kept remainder is q moved by 2, matching the moved remainder
                    // used in the subtraction. The cap uses ay/2 + ay%2, half of ay rounded up: ay
                    // = 7, s = -2 gives Uty.exp2(2 + 1 + 4). The last pass skips this, since no
                    // later pass reads a remainder.
                    i = d.mpx("x_"+@as, d.mod_sgn(x), d.mod_s_wire(q, 2), d.mod_s_wire(x));
                    i.maximum = ((Uty.exp2((-s + 1) + ((ay/2) + (ay%2))) < (i.maximum)) ? Uty.exp2((-s + 1) + ((ay/2) + (ay%2))) : (i.maximum));
                    i.minimum = (((1-i.maximum) > (i.minimum)) ? (1-i.maximum) : (i.minimum));
                }

                // y is the partial root moved by 1 with a one added, the candidate root when the
                // new bit is 1. The plain move by 1 is the candidate when the bit is 0.
                ax = d.add("y_"+@as, d.mod_wire(@do, 1), d.mod_wire(1, true));

                // The last pass writes the chosen root straight into the output mantissa. Every
                // earlier pass stores it in a fresh z wire and hands both z and the kept remainder
                // to the next pass.
                if(s == p_height) {
                    d.mpx(n.man, d.mod_sgn(x), d.mod_s_wire(@do, 1), d.mod_s_wire(ax));
                } else {
                    ez = d.new_wire("z_"+@as);
                    d.mpx(ez, d.mod_sgn(x), d.mod_s_wire(@do, 1), d.mod_s_wire(ax));
                    q = i;
                    @do = ez;
                }
            }
            // A variable exponent is moved by -1 to halve it; its parity already steered x_in
            // above.
            n.exp = new Wire(n.name + "_exp", d);
            if(e.exp != null) {
                if(e.exp.width != 0) {
                    d.let(n.exp, d.mod_wire(d.simple(e.exp), -1));
                } else {
                    // A constant exponent is halved with rounding toward minus infinity by first
                    // removing its low bit: bias 7 gives (7 - 1) / 2 = 3, and bias -7 gives (-7 -
                    // 1) / 2 = -4. The removed bit matches the one-place move applied to the
                    // mantissa.
                    d.set_prop(n.exp, true, 0, 0, (e.exp.bias - ((e.exp.bias >= 0 ? e.exp.bias : -e.exp.bias) & 1))/2);
                }
            }
            // p_height is added to the exponent bias to account for the result bits produced by
            // passes with s < 0. With sqrt_width = 8 this lowers the bias by 5.
            n.exp.bias += p_height;
            at = new OrNodes()
                ;
            OrNodes bt = new OrNodes()
                ;
            // bt collects the conditions for an invalid result: an incoming underflow or nan flag,
            // or a negative mantissa, whose sign is taken into the wire neg1.
            bt.Add(e.uf);
            bt.Add(e.nan);
            ey = new Wire("neg1", d);
            d.let(ey, d.mod_sgn(e.man));
            bt.Add(ey);
            // With the environment's nan_wire setting, the invalid conditions become the output
            // nan flag and uf is cleared; otherwise they are reported through uf.
            if(_eiviron.nan_wire) {
                n.nan = d.new_wire(n.name + "_nan", true, 0, 1, 0);
                d.ors(n.nan, bt);
                n.uf = null;
            } else {
                n.uf = d.new_wire(n.name + "_uf", true, 0, 1, 0);
                d.ors(n.uf, bt);
            }
            // Overflow is the input overflow ORed with the output uf, so without nan_wire an
            // invalid input also raises of.
            at.Add(e.of);
            at.Add(n.uf);
            n.of = d.new_wire(n.name + "_of", true, 0, 1, 0);
            d.ors(n.of, at);
            // The output is marked not certain before it is linked out.
            n.certain = false;
            d.set_outlink(outext, n, _list);
            d.finish();
        }
        /// <summary>
        /// Same construction as the overload above, except that the number of passes comes from the
        /// signed width of the prepared x_in rather than from an argument, and a one-bit exponent
        /// is handled on its own.
        /// </summary>
        public void sqrt(Link outext, Link in1ext, int ln)
        {
            Module  d = null;
            Link    e = null, i = null;
            Wire    x = null;
            Wire    n, t = null, q;
            Wire    ax, @do, ey, ez;
            string  @as;
            int     ay;
            OrNodes at;

            @as = null;
            x = null;
            n = null;
            ax = null;
            ez = null;
            at = null;
            ey = null;
            d = new Module("_sqrt", this, _list, _eiviron, _errors, ln);
            e = d.make_inlink("in1", in1ext);
            i = new Link("out", this);
            t = new Wire(string.Format("x_in"), d);			

            if(e.exp == null || (e.exp.width == 0 && (e.exp.bias & 1) == 0)) {
                d.let(t, d.mod_wire(d.simple(e.man)));
            } else if(e.exp.width == 0 && (e.exp.bias & 1) != 0) {
                d.let(t, d.mod_wire(d.simple(e.man), 1));
            } else {
                d.mpx(t, d.mod_wire(d.simple(e.exp), 1-d.simple(e.exp).width, 0), d.mod_s_wire(d.simple(e.man), 1), d.mod_s_wire(d.simple(e.man), 0));
            }

            @do = null;
            // Example t.swidth = 7: s_height = (7 + 1) / 2 - 1 = 3 and p_height = 3 - 7 - 1 = -5,
            // giving nine passes, p3..p0 then m1..m5.
            int s_height = (t.swidth + 1)/2 - 1;
            int p_height = s_height - t.swidth - 1;
            ay = Uty.log2(t.s_max);
            int s;

            for(s=s_height; s >= p_height; s--) {
                if(s < 0) {
                    @as = string.Format("m{0}", -s);
                } else {
                    @as = string.Format("p{0}", s);
                }

                q = d.@add("w_"+@as, d.mod_wire(@do, 2), d.mod_wire(1, true));

                if(s >= 0)   {
                    x = d.sub("d_"+@as, d.mod_wire(d.simple(t)), d.mod_wire(q, s*2));
                } else {
                    x = d.sub("d_"+@as, d.mod_wire(d.simple(t), 2), d.mod_wire(q));
                }

                if(s >= 0) {
                    n = d.mpx("x_"+@as, d.mod_sgn(x), d.mod_s_wire(t), d.mod_s_wire(x));
                    n.maximum = ((Uty.exp2((s + 1) + (ay/2)) < (n.maximum)) ? Uty.exp2((s + 1) + (ay/2)) : (n.maximum));
                    n.minimum = (((1-n.maximum) > (n.minimum)) ? (1-n.maximum) : (n.minimum));

                } else if(s != p_height) {
                    n = d.mpx("x_"+@as, d.mod_sgn(x), d.mod_s_wire(t, 2), d.mod_s_wire(x));
                    n.maximum = ((Uty.exp2((-s + 1) + ((ay/2) + (ay%2))) < (n.maximum)) ? Uty.exp2((-s + 1) + ((ay/2) + (ay%2))) : (n.maximum));
                    n.minimum = (((1-n.maximum) > (n.minimum)) ? (1-n.maximum) : (n.minimum));
                }

                ax = d.add("y_"+@as, d.mod_wire(@do, 1), d.mod_wire(1, true));

                if(s == p_height) {
                    d.mpx(i.man, d.mod_sgn(x), d.mod_s_wire(@do, 1), d.mod_s_wire(ax));
                } else {
                    ez = d.new_wire("z_"+@as);
                    d.mpx(ez, d.mod_sgn(x), d.mod_s_wire(@do, 1), d.mod_s_wire(ax));
                    // In this overload t carries the remainder and n each pass's kept remainder,
                    // the reverse of the letters used in the overload above.
                    t = n;
                    @do = ez;
                }
            }
            i.exp = new Wire(i.name + "_exp", d);
            if(e.exp != null) {
                if(e.exp.width != 0) {
                    // A one-bit exponent is not moved. Instead the output exponent gets range 0..0
                    // and bias 0, keeping the input exponent's certain flag, before p_height is
                    // added.
                    if(simple(e.exp).width == 1) {
                        i.exp.set_prop(e.exp.certain, 0, 0, 0);
                    } else {
                        d.let(i.exp, d.mod_wire(d.simple(e.exp), -1));
                    }
                } else {
                    d.set_prop(i.exp, true, 0, 0, (e.exp.bias - ((e.exp.bias >= 0 ? e.exp.bias : -e.exp.bias) & 1))/2);
                }
            }
            i.exp.bias += p_height;
            at = new OrNodes()
                ;
            OrNodes bt = new OrNodes()
                ;
            bt.Add(e.uf);
            bt.Add(e.nan);
            ey = new Wire("neg1", d);
            d.let(ey, d.mod_sgn(e.man));
            bt.Add(ey);
            if(_eiviron.nan_wire) {
                i.nan = d.new_wire(i.name + "_nan", true, 0, 1, 0);
                d.ors(i.nan, bt);
                i.uf = null;
            } else {
                i.uf = d.new_wire(i.name + "_uf", true, 0, 1, 0);
                d.ors(i.uf, bt);
            }
            at.Add(e.of);
            at.Add(i.uf);
            i.of = d.new_wire(i.name + "_of", true, 0, 1, 0);
            d.ors(i.of, at);
            i.certain = false;
            d.set_outlink(outext, i, _list);
            d.finish();
        }
        /// <summary>
        /// Shorthand for the full form with no move on in2.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, Wire in1, int ex_right1, Wire in2)
        {
            if_sgn(@out, cond, in1, ex_right1, in2, 0);
        }
        /// <summary>
        /// Shorthand for the full form with no move on in1.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, Wire in1, Wire in2, int ex_right2)
        {
            if_sgn(@out, cond, in1, 0, in2, ex_right2);
        }
        /// <summary>
        /// Drives out with in1 when cond is negative and with in2 when cond is zero or positive,
        /// each first moved by its ex_right count. A null input counts as the constant 0 and a
        /// width-0 input as the constant in its bias, so those cases go to the overloads that take
        /// long values.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, Wire in1, int ex_right1, Wire in2, int ex_right2)
        {
            long    maximum, minimum;
            bool    certain;
            ModWire sel = null;
            ModWire out1 = null;
            ModWire out2 = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. in1({0}), in2({1})", in1, in2));
                return;
            }
            // cond's true range runs from minimum + bias to maximum + bias. When that range cannot
            // be negative, in2 is copied; when it is wholly negative, in1 is copied, and no
            // multiplexer is built. Example minimum = 0, bias = 3: the range starts at 3, so in2
            // is used.
            if(cond.minimum + cond.bias >= 0) { // L->H        
                let(@out, mod_wire(in2, ex_right2));
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                let(@out, mod_wire(in1, ex_right1));
                return;
            }
            // Both inputs null gives the constant 0 on out.
            if(in1 == null && in2 == null) {
                @out.set_prop(true, 0, 0, 0);
                return;
            } else if(in1 == null) {
                if_sgn(@out, cond, 0, in2, ex_right2);
                return;
            } else if(in2 == null) {
                if_sgn(@out, cond, in1, ex_right1, 0);
                return;
            } else if(in1.width == 0 && in2.width == 0) {
                // Constant inputs are moved through Uty.ex_val first, so the long overloads
                // receive the already scaled values.
                if_sgn(@out, cond, Uty.ex_val(in1.bias, ex_right1, this), Uty.ex_val(in2.bias, ex_right2, this));
                return;
            } else if(in1.width == 0) {
                if_sgn(@out, cond, Uty.ex_val(in1.bias, ex_right1, this), in2, ex_right2);
                return;
            } else if(in2.width == 0) {
                if_sgn(@out, cond, in1, ex_right1, Uty.ex_val(in2.bias, ex_right2, this));
                return;
            } else {
                // The output range is the union of both moved input ranges, and it is certain only
                // when cond and both inputs are. Example: in1 range -4..10 and in2 range 0..20,
                // with no moves, give out -4..20.
                maximum = (Uty.ex_val(simple(in1).maximum, ex_right1, this) > Uty.ex_val(simple(in2).maximum, ex_right2, this) ? Uty.ex_val(simple(in1).maximum, ex_right1, this) : Uty.ex_val(simple(in2).maximum, ex_right2, this));
                minimum = (Uty.ex_val(simple(in1).minimum, ex_right1, this) < Uty.ex_val(simple(in2).minimum, ex_right2, this) ? Uty.ex_val(simple(in1).minimum, ex_right1, this) : Uty.ex_val(simple(in2).minimum, ex_right2, this));
                certain = cond.certain && in1.certain && in2.certain;
            }

            @out.set_prop(certain, minimum, maximum, 0);
            // sel takes cond through a move of 1 - width, leaving its top, sign bit. Each input
            // then goes through mod_s_wire with out's width minus its own width and ex_right, so
            // both data operands line up with out before mpx picks between them.
            sel = mod_wire(simple(cond), 0, 1-simple(cond).width);
            out1 = mod_s_wire(in1, @out.width - simple(in1).width - ex_right1, ex_right1);
            out2 = mod_s_wire(in2, @out.width - simple(in2).width - ex_right2, ex_right2);
            mpx(@out, sel, out1, out2);
        }
        /// <summary>
        /// Same selection as the full form, with no moves on either input.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, Wire in1, Wire in2)
        {
            long maximum, minimum;
            bool certain;
            ModWire sel = null;
            ModWire out1 = null;
            ModWire out2 = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. in1({0}), in2({1})", in1, in2));
                return;
            }
            if(cond.minimum + cond.bias >= 0) { // L->H        
                let(@out, mod_wire(in2));
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                let(@out, mod_wire(in1));
                return;
            }
            if(in1 == null && in2 == null) {
                @out.set_prop(true, 0, 0, 0);
                return;
            } else if(in1 == null) {
                if_sgn(@out, cond, 0, in2);
                return;
            } else if(in2 == null) {
                if_sgn(@out, cond, in1, 0);
                return;
            } else if(in1.width == 0 && in2.width == 0) {
                // Constant inputs go to the long overloads as their bias, since there is no move
                // to apply.
                if_sgn(@out, cond, in1.bias, in2.bias);
                return;
            } else if(in1.width == 0) {
                if_sgn(@out, cond, in1.bias, in2);
                return;
            } else if(in2.width == 0) {
                if_sgn(@out, cond, in1, in2.bias);
                return;
            } else {
                maximum = (simple(in1).maximum > simple(in2).maximum ? simple(in1).maximum : simple(in2).maximum);
                minimum = (simple(in1).minimum < simple(in2).minimum ? simple(in1).minimum : simple(in2).minimum);
                certain = cond.certain && in1.certain && in2.certain;
            }

            @out.set_prop(certain, minimum, maximum, 0);
            sel = mod_wire(simple(cond), 0, 1-simple(cond).width);
            out1 = mod_s_wire(in1, @out.width - simple(in1).width, 0);
            out2 = mod_s_wire(in2, @out.width - simple(in2).width, 0);
            mpx(@out, sel, out1, out2);
        }
        /// <summary>
        /// Chooses the constant const1 for a negative cond and in2, moved by ex_right2, otherwise.
        /// A cond known to be negative makes out the constant itself, through set_prop with range
        /// 0..0 and bias const1.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, long const1, Wire in2, int ex_right2)
        {
            long maximum, minimum;
            bool certain;
            ModWire sel = null;
            ModWire out2 = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. const1({0}), in2({1})", const1, in2));
                return;
            }
            if(cond.minimum + cond.bias >= 0) { // L->H        
                let(@out, mod_wire(in2, ex_right2));
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                @out.set_prop(true, 0, 0, const1);
                return;
            }
            // A null in2 counts as 0, leaving two constants.
            if(in2 == null) {
                if_sgn(@out, cond, const1, 0);
                return;
            } else {
                maximum = (const1 > Uty.ex_val(simple(in2).maximum, ex_right2, this) ? const1 : Uty.ex_val(simple(in2).maximum, ex_right2, this));
                minimum = (const1 < Uty.ex_val(simple(in2).minimum, ex_right2, this) ? const1 : Uty.ex_val(simple(in2).minimum, ex_right2, this));
                certain = cond.certain && in2.certain;
            }

            @out.set_prop(certain, minimum, maximum, 0);
            // Here the select is mod_sgn of cond, and the constant enters mpx through
            // mod_s_wire(const1, true).
            sel = mod_sgn(simple(cond));
            out2 = mod_s_wire(in2, ex_right2);
            mpx(@out, sel, mod_s_wire(const1, true), out2);
        }
        /// <summary>
        /// Same as the form above, with no move on in2.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, long const1, Wire in2)
        {
            long maximum, minimum;
            bool certain;
            ModWire sel = null;
            ModWire out2 = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. const1({0}), in2({1})", const1, in2));
                return;
            }
            if(cond.minimum + cond.bias >= 0) { // L->H        
                let(@out, mod_wire(in2));
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                @out.set_prop(true, 0, 0, const1);
                return;
            }
            if(in2 == null) {
                if_sgn(@out, cond, const1, 0);
                return;
            } else {
                maximum = (const1 > simple(in2).maximum ? const1 : simple(in2).maximum);
                minimum = (const1 < simple(in2).minimum ? const1 : simple(in2).minimum);
                certain = cond.certain && in2.certain;
            }

            @out.set_prop(certain, minimum, maximum, 0);
            sel = mod_sgn(simple(cond));
            out2 = mod_s_wire(in2);
            mpx(@out, sel, mod_s_wire(const1, true), out2);
        }
        /// <summary>
        /// Mirror of the const1 form: in1, moved by ex_right1, for a negative cond and the constant
        /// const2 otherwise.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, Wire in1, int ex_right1, long const2)
        {
            long maximum, minimum;
            bool certain;
            ModWire sel = null;
            ModWire out1 = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. in1({0}), const2({1})", in1, const2));
                return;
            }
            if(cond.minimum + cond.bias >= 0) { // L->H        
                @out.set_prop(true, 0, 0, const2);
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                let(@out, mod_wire(in1, ex_right1));
                return;
            }
            if(in1 == null) {
                if_sgn(@out, cond, 0, const2);
                return;
            } else {
                maximum = (const2 > Uty.ex_val(simple(in1).maximum, ex_right1, this) ? const2 : Uty.ex_val(simple(in1).maximum, ex_right1, this));
                minimum = (const2 < Uty.ex_val(simple(in1).minimum, ex_right1, this) ? const2 : Uty.ex_val(simple(in1).minimum, ex_right1, this));
                certain = cond.certain && in1.certain;
            }

            @out.set_prop(certain, minimum, maximum, 0);
            sel = mod_sgn(simple(cond));
            out1 = mod_s_wire(in1, ex_right1);
            mpx(@out, sel, out1, mod_s_wire(const2, true));
        }
        /// <summary>
        /// Same as the form above, with no move on in1.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, Wire in1, long const2)
        {
            long maximum, minimum;
            bool certain;
            ModWire sel = null;
            ModWire out1 = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. in1({0}), const2({1})", in1, const2));
                return;
            }
            if(cond.minimum + cond.bias >= 0) { // L->H        
                @out.set_prop(true, 0, 0, const2);
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                let(@out, mod_wire(in1));
                return;
            }
            if(in1 == null) {
                if_sgn(@out, cond, 0, const2);
                return;
            } else {
                maximum = (const2 > simple(in1).maximum ? const2 : simple(in1).maximum);
                minimum = (const2 < simple(in1).minimum ? const2 : simple(in1).minimum);
                certain = cond.certain && in1.certain;
            }

            @out.set_prop(certain, minimum, maximum, 0);
            sel = mod_sgn(simple(cond));
            out1 = mod_s_wire(in1);
            mpx(@out, sel, out1, mod_s_wire(const2, true));
        }
        /// <summary>
        /// With two constants, a decided cond turns out into one of them. Otherwise out spans both
        /// values, its certainty comes from cond alone, and a multiplexer on cond's sign picks
        /// const1 for negative and const2 otherwise. Example const1 = -1, const2 = 5: out ranges
        /// -1..5.
        /// </summary>
        public void if_sgn(Wire @out, Wire cond, long const1, long const2)
        {
            long maximum, minimum;
            ModWire sel = null;

            if(@out == null) {
                _list.Add(string.Format("*** error(if_sgn): out is null. const1({0}), const2({1})", const1, const2));
                return;
            }
            if(cond.minimum + cond.bias >= 0) { // L->H        
                @out.set_prop(true, 0, 0, const2);
                return;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                @out.set_prop(true, 0, 0, const1);
                return;
            } else {
                maximum = (const2 > const1 ? const2 : const1);
                minimum = (const2 < const1 ? const2 : const1);
            }

            @out.set_prop(cond.certain, minimum, maximum, 0);
            sel = mod_sgn(simple(cond));
            mpx(@out, sel, mod_s_wire(const1, true), mod_s_wire(const2, true));
        }
        /// <summary>
        /// Returning form: a new wire called name is built only when a multiplexer is needed. When
        /// cond decides the choice, the chosen input wire itself is returned, which may be null,
        /// and both inputs null also return null.
        /// </summary>
        public Wire if_sgn(string name, Wire cond, Wire in1, Wire in2)
        {
            Wire    ret;
            Wire    work = null;
            long    maximum, minimum;
            bool    certain;
            ModWire sel = null;
            ModWire out1 = null;
            ModWire out2 = null;

            if(cond.minimum + cond.bias >= 0) { // L->H
                ret = in2;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                ret = in1;
            } else if(in1 == null && in2 == null) {	// both null
                ret = null;
            } else if(in1 == null) {				// in2 only
                ret = if_sgn(name, cond, 0, in2);
            } else if(in2 == null) {				// in1 only
                ret = if_sgn(name, cond, in1, 0);
            } else if(in1.width == 0 && in2.width == 0) {	// const1 const2
                ret = if_sgn(name, cond, in1.bias, in2.bias);
            } else if(in1.width == 0) {					// in2 only
                ret = if_sgn(name, cond, in1.bias, in2);
            } else if(in2.width == 0) {					// in1 only
                ret = if_sgn(name, cond, in1, in2.bias);
            } else {									// normal
                maximum = (simple(in1).maximum > simple(in2).maximum ? simple(in1).maximum : simple(in2).maximum);
                minimum = (simple(in1).minimum < simple(in2).minimum ? simple(in1).minimum : simple(in2).minimum);
                certain = cond.certain && in1.certain && in2.certain;
                work = new Wire(name, certain, minimum, maximum, 0, this);
                sel = mod_wire(simple(cond), 0, 1-simple(cond).width);
                out1 = mod_s_wire(in1, work.width - simple(in1).width, 0);
                out2 = mod_s_wire(in2, work.width - simple(in2).width, 0);
                mpx(work, sel, out1, out2);
                ret = work;
            }
            return ret;
        }
        public Wire if_sgn(string name, Wire cond, long const1, Wire in2)
        {
            Wire    ret;
            Wire    work = null;
            long    maximum, minimum;
            bool    certain;
            ModWire sel = null;
            ModWire out2 = null;

            if(cond.minimum + cond.bias >= 0) { // L->H
                ret = in2;
            } else if(cond.maximum + cond.bias < 0) { // H->L
                // A decided cond returns a fresh constant wire named after its value: const1 = 12
                // gives a wire named 12 with range 0..0 and bias 12.
                ret = new Wire(const1.ToString(), true, 0, 0, const1, this);
            } else if(in2 == null) {				// in2 only
                ret = if_sgn(name, cond, const1, 0);
            } else {
                maximum = (const1 > simple(in2).maximum ? const1 : simple(in2).maximum);
                minimum = (const1 < simple(in2).minimum ? const1 : simple(in2).minimum);
                certain = cond.certain && in2.certain;
                work = new Wire(name, certain, minimum, maximum, 0, this);
                sel = mod_sgn(simple(cond));
                out2 = mod_s_wire(in2);
                mpx(work, sel, mod_s_wire(const1, true), out2);
                ret = work;
            }
            return ret;
        }
        /// <summary>
        /// Mirror of the form above: in1 for a negative cond, otherwise a fresh constant wire
        /// holding const2.
        /// </summary>
        public Wire if_sgn(string name, Wire cond, Wire in1, long const2)
        {
            Wire    ret;
            Wire    work = null;
            long    maximum, minimum;
            bool    certain;
            ModWire sel = null;
            ModWire out1 = null;

            if(cond.minimum + cond.bias >= 0) { // L->H
                ret = new Wire(const2.ToString(), true, 0, 0, const2, this);
            } else if(cond.maximum + cond.bias < 0) { // H->L
                ret = in1;
            } else if(in1 == null) {				// in1 only
                ret = if_sgn(name, cond, 0, const2);
            } else {
                maximum = (const2 > simple(in1).maximum ? const2 : simple(in1).maximum);
                minimum = (const2 < simple(in1).minimum ? const2 : simple(in1).minimum);
                certain = cond.certain && in1.certain;
                work = new Wire(name, certain, minimum, maximum, 0, this);
                sel = mod_sgn(simple(cond));
                out1 = mod_s_wire(in1);
                mpx(work, sel, out1, mod_s_wire(const2, true));
                ret = work;
            }
            return ret;
        }
        /// <summary>
        /// Both constants: a decided cond returns a fresh constant wire; otherwise the new wire
        /// spans the two values and is certain only when cond is.
        /// </summary>
        public Wire if_sgn(string name, Wire cond, long const1, long const2)
        {
            Wire    ret;
            Wire    work = null;
            long    maximum, minimum;
            ModWire sel = null;

            if(cond.minimum + cond.bias >= 0) { // L->H
                ret = new Wire(const2.ToString(), true, 0, 0, const2, this);
            } else if(cond.maximum + cond.bias < 0) { // H->L
                ret = new Wire(const1.ToString(), true, 0, 0, const1, this);
            } else {
                maximum = (const2 > const1 ? const2 : const1);
                minimum = (const2 < const1 ? const2 : const1);
                work = new Wire(name, cond.certain, minimum, maximum, 0, this);
                sel = mod_sgn(simple(cond));
                mpx(work, sel, mod_s_wire(const1, true), mod_s_wire(const2, true));
                ret = work;
            }
            return ret;
        }
        /// <summary>
        /// Moves cnt right by the amount in in1; cnt is the value and in1 the amount. A null or
        /// constant-zero in1 returns cnt itself, and a constant in1 gives one fixed move. Otherwise
        /// one shr stage per bit of in1 runs from the top bit down, each stage taking the previous
        /// stage's wire.
        /// </summary>
        public Wire shift_right(string name, string ext, Wire cnt, Wire in1)
        {
            Wire    @out;
            Wire    _max, _cnt;
            Wire    work = null;
            ModWire right = null;
            int     i;

            _max = null;
            _cnt = null;
            @out = null;
            // && binds tighter than ||, so this tests for null or a constant of zero.
            if(in1 == null || in1.width == 0 && in1.bias == 0) {
                @out = cnt;
                return @out;
            } else if(in1.width == 0) {
                _max = simple(cnt);
                // The range of the constant move comes from Uty.ex_val with -bias, the same count
                // mod_wire uses for the wire itself. Example bias 3: both use -3.
                work = new Wire(name, cnt.certain, Uty.ex_val(_max.minimum, (int)(-in1.bias), this), Uty.ex_val(_max.maximum, (int)(-in1.bias), this), 0, this);
                right = mod_wire(_max, 0, (int)(-in1.bias));
                let(work, right);
                @out = work;
                return @out;
            }
            _max = simple(in1);
            _cnt = cnt;
            @out = new Wire(name, this);
            // Example in1 width 3: stages work_<ext>2 and work_<ext>1 feed one another, and the i
            // = 0 stage writes out.
            for(i=_max.width - 1; i >= 0; i--) {
                if(i == 0) {
                    shr(@out, _cnt, _max, i);
                } else {
                    _cnt = shr("work_" + ext + i, _cnt, _max, i);
                }
            }
            return @out;
        }
        /// <summary>
        /// Mirror of shift_right for left moves. A constant in1 moves by +bias, and the stage chain
        /// runs from bit 0 up to the top bit, whose stage writes the result wire.
        /// </summary>
        public Wire shift_left(string name, string ext, Wire cnt, Wire in1)
        {
            Wire    @out;
            Wire    _max, _cnt;
            Wire    work = null;
            ModWire left = null;
            int     i;

            _max = null;
            _cnt = null;
            @out = null;
            if(in1 == null || in1.width == 0 && in1.bias == 0) {
                @out = cnt;
                return @out;
            } else if(in1.width == 0) {
                _max = simple(cnt);
                work = new Wire(name, cnt.certain, Uty.ex_val(_max.minimum, (int)in1.bias, this), Uty.ex_val(_max.maximum, (int)in1.bias, this), 0, this);
                left = mod_wire(_max, 0, (int)in1.bias);
                let(work, left);
                @out = work;
                return @out;
            }
            _max = simple(in1);
            _cnt = cnt;
            @out = new Wire(name, this);
            // Example in1 width 3: work_<ext>0, then work_<ext>1, then the i = 2 stage writes out.
            for(i=0; i < _max.width; i++) {
                if(i == _max.width - 1) {
                    shl(@out, _cnt, _max, i);
                } else {
                    _cnt = shl("work_" + ext + i, _cnt, _max, i);
                }
            }
            return @out;
        }
        /// <summary>
        /// Drives an existing out instead of returning a new wire, and reports a null out to _list.
        /// Intermediate stage wires are named work_ plus the bit index, with no ext.
        /// </summary>
        public void shift_left(Wire @out, Wire cnt, Wire in1)       
        {
            Wire        _max;
            ModWire     left = null;
            int         i;

            _max = null;
            if(@out == null) {
                _list.Add(string.Format("*** error(shift_left): out is null. in1({0}), cnt({1})", in1, cnt));
                return;
            }
            if(in1 == null || in1.width == 0 && in1.bias == 0) {
                let(@out, mod_wire(cnt));
                return;
            } else if(in1.width == 0) {
                _max = simple(cnt);
                @out.set_prop(cnt.certain, Uty.ex_val(_max.minimum, (int)in1.bias, this), Uty.ex_val(_max.maximum, (int)in1.bias, this), 0);
                left = mod_wire(_max, 0, (int)in1.bias);
                let(@out, left);
                return;
            }
            _max = simple(in1);
            for(i=0; i < _max.width; i++) {
                if(i == _max.width - 1) {
                    shl(@out, cnt, _max, i);
                } else {
                    // The cnt parameter is reused to carry each stage's output into the next
                    // stage.
                    cnt = shl(@"work_" + i, cnt, _max, i);
                }
            }
            return;
        }
	}
}
