/*
 * Builds shift and bitwise-logic circuitry out of Wire objects on this Module. A variable shift is
 * split into one two-way stage per count bit. Each stage hands mpx, or mod_node with Ops.Mow, a
 * count bit, a shifted copy and an unshifted copy of the previous stage, and the stages chain into
 * the caller's output wire. Alongside the connections, each method computes the result's minimum,
 * maximum and certainty from the input and count ranges through Uty.ex_val, and logs problems as
 * text in _list instead of throwing. shr_lt and shl_gt compare two counts and shift by their
 * difference; the *_pos and *_neg methods split on the sign of the count range and call shl_all or
 * shr_all; the logic wrappers forward to the *_flag methods with invert flags.
 */
namespace BELVIFEN
{
    using System;

    public partial class Module
    {
        /// <summary>
        /// Builds and returns a new wire named name for one stage of a right shift, controlled by
        /// bit `bit` of s_cnt. A biased s_cnt or an out-of-range bit is only logged to _list, and
        /// construction continues after logging. A null in1, or one whose width and bias are both
        /// zero, yields a certain wire fixed at 0..0, with no selection built.
        /// </summary>
        public BELVIFEN.Wire shr(String name, BELVIFEN.Wire in1, BELVIFEN.Wire s_cnt, int bit) {
            BELVIFEN.Wire da, qq, tmp, wire;
            int amount;
            long p, r;
            BELVIFEN.ModWire my_s_mod = null;

            wire = null;
            da = null;
            qq = null;

            BELVIFEN.ModWire my_op1 = null;
            BELVIFEN.ModWire my_op2 = null;

            int sign;
            long min_s, max_s;

            if(s_cnt.bias != 0) {
                _list.Add(String.Format("*** error(shl:{0}): s_cnt has bias({1})", name, s_cnt.bias));
            }
            // Valid bit positions are 0 through s_cnt.width - 1.
            if(bit < 0 || bit >= s_cnt.width) {
                _list.Add(String.Format("*** error(shl:{0}): bit({1}) >= s_cnt->width({2})", name, bit, s_cnt.width));
            }
            if(in1 == null || in1.width == 0 && in1.bias == 0) {
                tmp = new BELVIFEN.Wire(name, true, 0, 0, 0, this);
            } else {
                // The top bit of a signed count carries negative weight in two's complement. So
                // that bit gets a positive amount, while every other bit gets a negative one. This
                // signed amount is what ex_val and mod_s_wire receive below.
                if(s_cnt.sd && bit == s_cnt.width - 1) {
                    sign = 1;
                } else {
                    sign = 0;
                }
                if(sign != 0) {
                    amount = ((int)BELVIFEN.Uty.exp2(bit, "shr:rev3", _list));
                } else {
                    amount = ((int)(- BELVIFEN.Uty.exp2(bit, "shr:non3", _list)));
                }
                // Picks count bit `bit` using the argument pattern (1 - width + t, -t), which the
                // other per-bit stages in this file also use for bit t.
                my_s_mod = mod_wire(s_cnt, 1 - s_cnt.width + bit, - bit);
                // A width-0 input is a constant held entirely in bias. The result range spans that
                // constant and its shifted value, ordered with Min/Max because the shifted value
                // may lie on either side. mpx then gets the selector, the shifted constant and the
                // unshifted constant, in that order.
                if(in1.width == 0) {
                    min_s = in1.bias;
                    max_s = BELVIFEN.Uty.ex_val(min_s, amount, this);
                    wire = new BELVIFEN.Wire(name, in1.certain, Math.Min(min_s, max_s), Math.Max(min_s, max_s), 0, this);
                    mpx(wire, my_s_mod, mod_s_wire(max_s, true), mod_s_wire(min_s, true));
                    tmp = wire;
                } else {
                    da = simple(in1);
                    // The range is widened to cover both the unshifted and the shifted bounds, so
                    // that qq can hold either choice. qq.width, read from the new wire, is then
                    // used to pad both operands.
                    p = Math.Min(da.minimum, BELVIFEN.Uty.ex_val(da.minimum, amount, this));
                    r = Math.Max(da.maximum, BELVIFEN.Uty.ex_val(da.maximum, amount, this));
                    qq = new BELVIFEN.Wire(name, da.certain, p, r, 0, this);
                    // Both operands are padded by the width gap, and the shifted one also
                    // subtracts amount. Example: da width 8, qq width 10 and amount -4 give op2
                    // arguments (2, 0) and op1 arguments (6, -4).
                    my_op2 = mod_s_wire(da, qq.width - da.width, 0);
                    my_op1 = mod_s_wire(da, qq.width - da.width - amount, amount);
                    mpx(qq, my_s_mod, my_op1, my_op2);
                    tmp = qq;
                }
            }
            return tmp;
        }

        /* shr(out, s_in, a_cnt), s_in は有符号数 out は s_in と同じ広さ */
        public void shr(BELVIFEN.Wire _out, BELVIFEN.Wire s_in, BELVIFEN.Wire a_cnt, String name) {
            // Right-shifts s_in by the whole of a_cnt, from the top count bit down to bit 0, with
            // each stage feeding the next through in2. Intermediate stages get fresh wires named
            // "w{name}_{i}", and only the bit-0 stage writes _out. For a 3-bit count and name "x"
            // the chain is wx_2, wx_1, then _out. A zero-width count runs no stage and leaves _out
            // undriven.
            int i;
            BELVIFEN.Wire in2 = null, out1 = null, out2 = null;

            in2 = simple(s_in);
            out2 = simple(a_cnt);
            for(i = out2.width - 1; i >= 0; --i) {
                if(i != 0) {
                    out1 = new_wire(String.Format("w{0}_{1}", name, i));
                } else {
                    out1 = _out;
                }
                long bit_amount = Uty.exp2(i);
                // As in the single-stage shr, the top bit of a signed count shifts by +bit_amount
                // and every other bit by -bit_amount. mpx gets the count bit, then the shifted
                // copy, then the unshifted copy.
                if(out2.sd && i == out2.width - 1) {
                    mpx(out1, mod_bit(out2, i), mod_s_wire(in2, (int)bit_amount), mod_s_wire(in2));
                } else {
                    mpx(out1, mod_bit(out2, i), mod_s_wire(in2, (int)(-bit_amount)), mod_s_wire(in2));
                }
                // in2 advances only for stages before bit 0, because the bit-0 stage ends the
                // chain.
                if(i != 0) {
                    in2 = out1;
                }
            }
        }
        /* shrb(out, s_in, a_cnt) は算術シフト s_in は有符号数 out は s_in と同じ広さ */
        public void shrb(BELVIFEN.Wire _out, BELVIFEN.Wire s_in, BELVIFEN.Wire a_cnt, String name) {
            // Unlike shr, this uses s_in without simplifying it and skips the top bit of a_cnt.
            // Stages run for bits 0 up to width-2, and the width-2 stage writes _out. With a_cnt
            // of width 1 or less no stage runs and _out stays undriven. shr_lt calls it only for a
            // signed difference and handles that sign bit with its own mpx.
            int i;
            BELVIFEN.Wire in1 = null, out1 = null;

            in1 = s_in;
            for(i = 0; i < a_cnt.width - 1; ++i) {
                long n = Uty.exp2(i);
                // The shift distance is capped at the current stage's width; e.g. if exp2(i) is 8
                // and in1.width is 5, n becomes 5. in1.width is re-read on each pass because in1
                // moves along the chain.
                if(n > in1.width) {
                    n = in1.width;
                }
                if(i == a_cnt.width - 2) {
                    out1 = _out;
                } else {
                    out1 = new Wire(String.Format("w{0}_{1}", name, i), this);
                }
                // The range is the union of the unshifted and shifted bounds, since the stage can
                // pass either. The bias is set to 0.
                out1.set_prop(in1.certain, Math.Min(in1.minimum, Uty.ex_val(in1.minimum, (int)(-n), this)),
                    Math.Max(in1.maximum, Uty.ex_val(in1.maximum, (int)(-n), this)), 0);
                mod_node(
                    (int)Ops.Mow, out1,
                    mod_wire(a_cnt, 1 - a_cnt.width + i, -i),
                    mod_wire(in1, (int)(-n)), mod_wire(in1)
                );
                in1 = out1;
            }
        }

        /* >> shr_lt(wire, NULL, in1, cnt, 20, name);            */
        /* << shr_lt(wire, NULL, in1, 20, cnt, name);            */
        /* >> shr_lt(out, out_cnt, in1, cnt1, cnt2, name);       */
        /* << shr_lt(out, out_cnt, in1, cnt2, cnt1, name);       */

        public void shr_lt(BELVIFEN.Wire _out, BELVIFEN.Wire out_cnt, BELVIFEN.Wire in1, BELVIFEN.Wire cnt1, BELVIFEN.Wire cnt2, String name) {
            // Aligns in1 to the larger of two counts. When cnt1 is the smaller, in1 is shifted
            // right by cnt2 - cnt1, and out_cnt reports the count the result corresponds to. A
            // null count reads as a constant 0, with width, bias, s_min and s_max all 0. A null
            // in1 is only logged as a warning.
            BELVIFEN.Wire in3;
            BELVIFEN.Wire wire = null;
            long s_cnt2, s_cnt1;
            BELVIFEN.Wire wire2, wire3;

            in3 = null;
            wire2 = null;
            wire3 = null;
            if(in1 == null) {
                _list.Add("*** warning(shl_lt: in1 is null");
            }
            long max_cnt1, min_cnt1, max_cnt2, min_cnt2;
            max_cnt1 = cnt1 == null ? 0 : cnt1.s_max;
            min_cnt1 = cnt1 == null ? 0 : cnt1.s_min;
            max_cnt2 = cnt2 == null ? 0 : cnt2.s_max;
            min_cnt2 = cnt2 == null ? 0 : cnt2.s_min;
            int width_cnt1, width_cnt2;
            width_cnt1 = cnt1 == null ? 0 : cnt1.width;
            width_cnt2 = cnt2 == null ? 0 : cnt2.width;
            s_cnt1 = cnt1 == null ? 0 : cnt1.bias;
            s_cnt2 = cnt2 == null ? 0 : cnt2.bias;
            // Both counts are constant, so the shift distance is known now and no selection logic
            // is built. If cnt1 is already at least cnt2, in1 and cnt1 pass through unchanged.
            if(width_cnt1 == 0 && width_cnt2 == 0) {    /* 定数処理は特別 */
                if(s_cnt1 >= s_cnt2) {
                    let(_out, mod_wire(in1));
                    let(out_cnt, mod_wire(cnt1));
                } else if(in1.width == 0) {
                    _out.maximum = 0;
                    _out.minimum = 0;
                    _out.bias = Uty.ex_val(in1.bias, (int)(- (s_cnt2 - s_cnt1)), this);
                    let(out_cnt, mod_wire(cnt2));
                } else {
                    int n;
                    // Example: cnt1 bias 3 and cnt2 bias 7 give n = 4, so _out is in3 shifted by
                    // -4. The range is written after let, so these ex_val bounds with zero bias
                    // are what _out holds afterwards.
                    n = ((int)(s_cnt2 - s_cnt1));
                    in3 = simple(in1);
                    let(_out, mod_wire(in3, -n));
                    _out.maximum = BELVIFEN.Uty.ex_val(in3.maximum, -n, this);
                    _out.minimum = BELVIFEN.Uty.ex_val(in3.minimum, -n, this);
                    _out.bias = 0;
                    let(out_cnt, mod_wire(cnt2));
                }
            } else if(min_cnt1 >= max_cnt2) {       /* ノーチェック */
                let(_out, mod_wire(in1));
                let(out_cnt, mod_wire(cnt1));
            } else {                                /* チェック */
                // The difference cnt2 - cnt1 gets its own wire named "dexp" + name. If its
                // simplified form is not sd, the plain shr chain applies across all its bits, and
                // the count becomes cnt2.
                wire3 = sub("dexp" + name, mod_wire(cnt2), mod_wire(cnt1));
                wire2 = simple(wire3);
                if(wire2.sd == false) {
                    shr(_out, simple(in1), wire2, name);
                    let(out_cnt, mod_wire(cnt2));
                } else {
                    // The difference may be negative here. shrb handles the bits below its sign.
                    // Each mpx, driven by mod_sgn of the difference, receives in1 or cnt1 first
                    // and the shifted value or cnt2 second. This matches the constant case, where
                    // cnt1 >= cnt2 keeps in1.
                    wire = new Wire("w" + name, this);
                    shrb(wire, simple(in1), wire2, name);
                    mpx(_out, mod_sgn(wire2), mod_s_wire(in1), mod_s_wire(wire));
                    mpx(out_cnt, mod_sgn(wire2), mod_s_wire(cnt1), mod_s_wire(cnt2));
                }
            }
        }

        /// <summary>
        /// Makes the same decisions as the overload with out_cnt but writes no count output, so the
        /// signed case needs only one mpx.
        /// </summary>
        public void shr_lt(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt1, BELVIFEN.Wire cnt2, String name) {
            BELVIFEN.Wire in3;
            BELVIFEN.Wire wire = null;
            long s_cnt2, s_cnt1;
            BELVIFEN.Wire wire2, wire3;

            in3 = null;
            wire2 = null;
            wire3 = null;
            if(in1 == null) {
                _list.Add("*** warning(shl_lt: in1 is null");
            }
            long max_cnt1, min_cnt1, max_cnt2, min_cnt2;
            max_cnt1 = cnt1 == null ? 0 : cnt1.s_max;
            min_cnt1 = cnt1 == null ? 0 : cnt1.s_min;
            max_cnt2 = cnt2 == null ? 0 : cnt2.s_max;
            min_cnt2 = cnt2 == null ? 0 : cnt2.s_min;
            int width_cnt1, width_cnt2;
            width_cnt1 = cnt1 == null ? 0 : cnt1.width;
            width_cnt2 = cnt2 == null ? 0 : cnt2.width;
            s_cnt1 = cnt1 == null ? 0 : cnt1.bias;
            s_cnt2 = cnt2 == null ? 0 : cnt2.bias;
            if(width_cnt1 == 0 && width_cnt2 == 0) {    /* 定数処理は特別 */
                if(s_cnt1 >= s_cnt2) {
                    let(_out, mod_wire(in1));
                } else if(in1.width == 0) {
                    _out.maximum = 0;
                    _out.minimum = 0;
                    _out.bias = Uty.ex_val(in1.bias, (int)(- (s_cnt2 - s_cnt1)), this);
                } else {
                    int n;
                    n = ((int)(s_cnt2 - s_cnt1));
                    in3 = simple(in1);
                    let(_out, mod_wire(in3, -n));
                    _out.maximum = BELVIFEN.Uty.ex_val(in3.maximum, -n, this);
                    _out.minimum = BELVIFEN.Uty.ex_val(in3.minimum, -n, this);
                    _out.bias = 0;
                }
            } else if(min_cnt1 >= max_cnt2) {       /* ノーチェック */
                let(_out, mod_wire(in1));
            } else {                                /* チェック */
                wire3 = sub("dexp" + name, mod_wire(cnt2), mod_wire(cnt1));
                wire2 = simple(wire3);
                if(wire2.sd == false) {
                    shr(_out, simple(in1), wire2, name);
                } else {
                    wire = new Wire("w" + name, this);
                    shrb(wire, simple(in1), wire2, name);
                    mpx(_out, mod_sgn(wire2), mod_s_wire(in1), mod_s_wire(wire));
                }
            }
        }

        /* >> shl_gt(wire, NULL, in1, 20, cnt, name);            */
        /* << shl_gt(wire, NULL, in1, cnt, 20, name);            */
        /* >> shl_gt(out, out_cnt, in1, cnt1, cnt2, name);       */
        /* << shl_gt(out, out_cnt, in1, cnt2, cnt1, name);       */

        public void shl_gt(BELVIFEN.Wire _out, BELVIFEN.Wire out_cnt, BELVIFEN.Wire in1, BELVIFEN.Wire cnt1, BELVIFEN.Wire cnt2, String name) {
            // Mirror of shr_lt for left shifts. When cnt1 exceeds cnt2, in1 is shifted left by
            // cnt1 - cnt2 and out_cnt takes cnt2; otherwise in1 and cnt1 pass through. The shift
            // stages come from shl and shlb.
            BELVIFEN.Wire in3;
            BELVIFEN.Wire wire = null;
            long s_cnt2, s_cnt1;
            BELVIFEN.Wire wire2, wire3;

            in3 = null;
            wire2 = null;
            wire3 = null;
            if(in1 == null) {
                _list.Add("*** warning(shl_gt: in1 is null");
            }
            long max_cnt1, min_cnt1, max_cnt2, min_cnt2;
            max_cnt1 = cnt1 == null ? 0 : cnt1.s_max;
            min_cnt1 = cnt1 == null ? 0 : cnt1.s_min;
            max_cnt2 = cnt2 == null ? 0 : cnt2.s_max;
            min_cnt2 = cnt2 == null ? 0 : cnt2.s_min;
            int width_cnt1, width_cnt2;
            width_cnt1 = cnt1 == null ? 0 : cnt1.width;
            width_cnt2 = cnt2 == null ? 0 : cnt2.width;
            s_cnt1 = cnt1 == null ? 0 : cnt1.bias;
            s_cnt2 = cnt2 == null ? 0 : cnt2.bias;
            if(width_cnt1 == 0 && width_cnt2 == 0) {    /* 定数処理は特別 */
                if(s_cnt1 <= s_cnt2) {
                    let(_out, mod_wire(in1));
                    let(out_cnt, mod_wire(cnt1));
                } else if(in1.width == 0) {
                    _out.maximum = 0;
                    _out.minimum = 0;
                    _out.bias = Uty.ex_val(in1.bias, (int)(s_cnt1 - s_cnt2), this);
                    let(out_cnt, mod_wire(cnt2));
                } else {
                    int n;
                    // The shift amount is positive here, the opposite of shr_lt. Example: cnt1
                    // bias 6 and cnt2 bias 2 give n = 4, with cnt2 as the resulting count.
                    n = ((int)(s_cnt1 - s_cnt2));
                    in3 = simple(in1);
                    let(_out, mod_wire(in3, n));
                    _out.maximum = BELVIFEN.Uty.ex_val(in3.maximum, n, this);
                    _out.minimum = BELVIFEN.Uty.ex_val(in3.minimum, n, this);
                    _out.bias = 0;
                    let(out_cnt, mod_wire(cnt2));
                }
            } else if(max_cnt1 <= min_cnt2) {       /* ノーチェック */
                let(_out, mod_wire(in1));
                let(out_cnt, mod_wire(cnt1));
            } else {                                /* チェック */
                // The difference is cnt1 - cnt2 here, the reverse of shr_lt's operand order.
                wire3 = sub("dexp" + name, mod_wire(cnt1), mod_wire(cnt2));
                wire2 = simple(wire3);
                if(wire2.sd == false) {
                    shl(_out, simple(in1), wire2, name);
                    let(out_cnt, mod_wire(cnt2));
                } else {
                    wire = new Wire("w" + name, this);
                    shlb(wire, simple(in1), wire2, name);
                    mpx(_out, mod_sgn(wire2), mod_s_wire(in1), mod_s_wire(wire));
                    mpx(out_cnt, mod_sgn(wire2), mod_s_wire(cnt1), mod_s_wire(cnt2));
                }
            }
        }

        /// <summary>
        /// Count-free overload of the shl_gt above, with the same branch structure and a single mpx
        /// in the signed case.
        /// </summary>
        public void shl_gt(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt1, BELVIFEN.Wire cnt2, String name) {
            BELVIFEN.Wire in3;
            BELVIFEN.Wire wire = null;
            long s_cnt2, s_cnt1;
            BELVIFEN.Wire wire2, wire3;

            in3 = null;
            wire2 = null;
            wire3 = null;
            if(in1 == null) {
                _list.Add("*** warning(shl_gt): in1 is null");
            }
            long max_cnt1, min_cnt1, max_cnt2, min_cnt2;
            max_cnt1 = cnt1 == null ? 0 : cnt1.s_max;
            min_cnt1 = cnt1 == null ? 0 : cnt1.s_min;
            max_cnt2 = cnt2 == null ? 0 : cnt2.s_max;
            min_cnt2 = cnt2 == null ? 0 : cnt2.s_min;
            int width_cnt1, width_cnt2;
            width_cnt1 = cnt1 == null ? 0 : cnt1.width;
            width_cnt2 = cnt2 == null ? 0 : cnt2.width;
            s_cnt1 = cnt1 == null ? 0 : cnt1.bias;
            s_cnt2 = cnt2 == null ? 0 : cnt2.bias;
            if(width_cnt1 == 0 && width_cnt2 == 0) {    /* 定数処理は特別 */
                if(s_cnt1 <= s_cnt2) {
                    let(_out, mod_wire(in1));
                } else if(in1.width == 0) {
                    _out.maximum = 0;
                    _out.minimum = 0;
                    _out.bias = Uty.ex_val(in1.bias, (int)(s_cnt1 - s_cnt2), this);
                } else {
                    int n;
                    n = ((int)(s_cnt1 - s_cnt2));
                    in3 = simple(in1);
                    let(_out, mod_wire(in3, n));
                    _out.maximum = BELVIFEN.Uty.ex_val(in3.maximum, n, this);
                    _out.minimum = BELVIFEN.Uty.ex_val(in3.minimum, n, this);
                    _out.bias = 0;
                }
            } else if(max_cnt1 <= min_cnt2) {       /* ノーチェック */
                let(_out, mod_wire(in1));
            } else {                                /* チェック */
                wire3 = sub("dexp" + name, mod_wire(cnt1), mod_wire(cnt2));
                wire2 = simple(wire3);
                if(wire2.sd == false) {
                    shl(_out, simple(in1), wire2, name);
                } else {
                    wire = new Wire("w" + name, this);
                    shlb(wire, simple(in1), wire2, name);
                    mpx(_out, mod_sgn(wire2), mod_s_wire(in1), mod_s_wire(wire));
                }
            }
        }
        /* << shl_all(out, in1, a_cnt, name);    左 shift left */

        public void shl_all(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt, String name) {
            // Left-shifts in1 by the whole cnt in up to three phases. First comes one Ops.Mow
            // stage per non-sign count bit, from bit 0 upward. Then comes a fixed let shift by
            // cnt.bias, and, for a signed count, a stage on the top bit. The phase conditions let
            // at most one phase write _out: the last bit stage for an unsigned zero-bias count,
            // the bias phase for an unsigned biased count, or the top-bit stage for a signed
            // count. An unsigned zero-width, zero-bias count drives nothing, and only the range is
            // set.
            BELVIFEN.Wire wire;
            long max_min_max, max_min_min, min_max_max, min_max_min;
            int t;
            BELVIFEN.Wire wire2 = null;
            wire = null;
            BELVIFEN.Wire out1 = null;

            BELVIFEN.ModWire my_s_mod = null;
            BELVIFEN.ModWire my_op1_mod = null;
            BELVIFEN.ModWire my_op2_mod = null;

            wire2 = simple(in1);
            wire = wire2;
            // m counts the bits that each shift left by exp2(t). A signed count's top bit is left
            // out here and handled after the bias.
            int m = cnt.width - (cnt.sd ? 1 : 0);
            if(m > 0) {
                for(t = 0; t < m; ++t) {
                    if(cnt.bias == 0 && cnt.sd == false && t == m - 1) {
                        out1 = _out;
                    } else {
                        // Intermediate wires take only the shifted bounds of the previous stage as
                        // their range.
                        out1 = new Wire(String.Format("{0}_{1}", name, t), wire.certain,
                            Uty.ex_val(wire.minimum, (int)Uty.exp2(t), this), Uty.ex_val(wire.maximum, (int)Uty.exp2(t), this), 0, this);
                    }
                    my_s_mod = mod_wire(cnt, 1 - cnt.width + t, -t);
                    my_op1_mod = mod_wire(wire, (int)Uty.exp2(t));
                    my_op2_mod = mod_wire(wire);
                    mod_node((int)Ops.Mow, out1, my_s_mod, my_op1_mod, my_op2_mod);
                    wire = out1;
                }
            }
            // The bias is a constant part of the count, so it is applied unconditionally with let.
            // For a signed count the result still feeds the top-bit stage, so it goes to a
            // "{name}_b" wire.
            if(cnt.bias != 0) {
                if(cnt.sd) {
                    out1 = new Wire(String.Format("{0}_b", name), wire.certain,
                        Uty.ex_val(wire.minimum, (int)cnt.bias, this), Uty.ex_val(wire.maximum, (int)cnt.bias, this), 0, this);
                } else {
                    out1 = _out;
                }
                let(out1, mod_wire(wire, (int)cnt.bias));
                wire = out1;
            }
            if(cnt.sd) {
                // The top bit of a signed count has weight -exp2(width-1), so the selected copy
                // moves by -qq. The selector mod_wire(cnt, 1 - cnt.width) is the same one the
                // *_pos and *_neg methods use.
                long qq = Uty.exp2(cnt.width - 1);
                mod_node((int)Ops.Mow, _out,
                    mod_wire(cnt, 1 - cnt.width),
                    mod_wire(wire, (int)(-qq)), mod_wire(wire)
                );
            }

            // The range is recomputed from the simplified input wire2, not from the last stage.
            // The four corners of input bound and count bound (count min or max plus bias) go
            // through ex_val. Example: a count of 0..3 with bias 1 gives limits 1 and 4.
            _out.certain = in1.certain;
            long limit_max = cnt.maximum + cnt.bias;
            long limit_min = cnt.minimum + cnt.bias;
            /* 全ての組み合わせの内、最小の値を _out.minimum
             */
            max_min_max = BELVIFEN.Uty.ex_val(wire2.maximum, (int)limit_max, this);
            max_min_min = BELVIFEN.Uty.ex_val(wire2.maximum, (int)limit_min, this);
            min_max_max = BELVIFEN.Uty.ex_val(wire2.minimum, (int)limit_max, this);
            min_max_min = BELVIFEN.Uty.ex_val(wire2.minimum, (int)limit_min, this);
            _out.minimum = Math.Min(Math.Min(max_min_max, max_min_min), Math.Min(min_max_max, min_max_min));
            _out.maximum = Math.Max(Math.Max(max_min_max, max_min_min), Math.Max(min_max_max, min_max_min));
            _out.bias = 0;
        }
        /* >> shl_pos(out, in1, a_cnt, name);           単方向シフト左
         */

        public void shl_pos(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt, String name) {
            // Splits on the count range. A range whose minimum plus bias is at least 0 goes
            // straight to shl_all, and one whose maximum plus bias is at most 0 passes in1
            // through. 0..0 takes the shl_all branch, because that test comes first. A straddling
            // range, e.g. -2..5, builds the shifted value in "{name}_out" and selects on the top
            // count bit. mod_node receives the unshifted input before the shifted one.
            BELVIFEN.Wire out1 = null;
            BELVIFEN.Wire in2 = null;
            if(cnt.minimum + cnt.bias >= 0) {
                shl_all(_out, in1, cnt, name);
            } else if(cnt.maximum + cnt.bias <= 0) {
                let(_out, mod_wire(in1));
            } else {
                out1 = new Wire(String.Format("{0}_out", name), this);
                shl_all(out1, in1, cnt, name);
                in2 = simple(in1);
                _out.certain = in1.certain;
                if(out1 == null) {
                    _list.Add("*** error(shl_pos): out_p is null");
                } else if(in2 == null) {
                    _list.Add("*** error(shl_pos): in1_s is null");
                } else {
                    // The union of both ranges is used because the selector can pass either
                    // operand.
                    _out.minimum = Math.Min(out1.minimum, in2.minimum);
                    _out.maximum = Math.Max(out1.maximum, in2.maximum);
                    _out.bias = 0;
                    mod_node((int)Ops.Mow, _out, mod_wire(cnt, 1 - cnt.width), mod_wire(in2), mod_wire(out1));
                }
            }
        }
        /* << shl_neg(out, in1, a_cnt, name);           単方向シフト左
         */

        public void shl_neg(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt, String name) {
            // Counterpart of shl_pos: a count range wholly below 0 goes to shr_all, and one at or
            // above 0 leaves in1 unchanged, so 0..0 passes through here. A straddling range
            // simplifies in1 before calling shr_all into "{name}_out". mod_node then gets the
            // shifted result before the unshifted input, the reverse of shl_pos.
            BELVIFEN.Wire out1 = null, in2 = null;
            if(cnt.maximum + cnt.bias < 0) {
                shr_all(_out, in1, cnt, name);
            } else if(cnt.minimum + cnt.bias >= 0) {
                let(_out, mod_wire(in1));
            } else {
                out1 = new Wire(String.Format("{0}_out", name), this);
                in2 = simple(in1);
                shr_all(out1, in2, cnt, name);
                _out.certain = in1.certain;
                if(out1 == null) {
                    _list.Add("*** error(shl_neg): out_n is null");
                } else if(in2 == null) {
                    _list.Add("*** error(shl_neg): in1_s is null");
                } else {
                    _out.minimum = Math.Min(out1.minimum, in2.minimum);
                    _out.maximum = Math.Max(out1.maximum, in2.maximum);
                    _out.bias = 0;
                    mod_node((int)Ops.Mow, _out, mod_wire(cnt, 1 - cnt.width), mod_wire(out1), mod_wire(in2));
                }
            }
        }
        /* >> shr_all(out, in1, a_cnt, name);   左 shift right */

        public void shr_all(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt, String name) {
            // Right-shifts in1 by the whole cnt, with the phases in the reverse order of shl_all.
            // The signed top-bit stage comes first, then the fixed bias shift, then one stage per
            // remaining count bit from bit 0 upward. Each phase checks whether any later phase
            // will run, so at most one of them drives _out. An unsigned count with zero width and
            // zero bias drives none.
            BELVIFEN.Wire wire;
            long max_min_max, max_min_min, min_max_max, min_max_min;
            int t;
            BELVIFEN.Wire wire2 = null;
            wire = null;
            BELVIFEN.Wire wire3, _out1;

            wire2 = simple(in1);
            wire = wire2;
            if(cnt.sd) {
                long qq = Uty.exp2(cnt.width - 1);
                // A one-bit signed count with no bias has no later phase, since m is 0 and the
                // bias step is skipped, so this stage is the output.
                if(cnt.width == 1 && cnt.bias == 0) {
                    wire3 = _out;
                } else {
                    wire3 = new Wire(String.Format("{0}_s", name), wire.certain,
                        Uty.ex_val(wire.minimum, (int)qq, this), Uty.ex_val(wire.maximum, (int)qq, this), 0, this);
                }
                // Here the shift goes in the third mod_wire argument. The top-bit copy passes +qq,
                // while the bit stages below pass -q in that position.
                mod_node((int)Ops.Mow, wire3, mod_wire(cnt, 1 - cnt.width), mod_wire(wire, 0, (int)qq), mod_wire(wire));
                wire = wire3;
            }
            if(cnt.bias != 0) {
                // Width equals 1 for a signed count, or 0 for an unsigned one, exactly when m is
                // 0. In that case no bit stage follows, and the bias shift is the final phase.
                if(cnt.width == (cnt.sd ? 1 : 0)) {
                    _out1 = _out;
                } else {
                    _out1 = new Wire(String.Format("{0}_b", name), wire.certain,
                        Math.Min(wire.minimum, Uty.ex_val(wire.minimum, (int)(- cnt.bias), this)),
                        Math.Max(wire.maximum, Uty.ex_val(wire.maximum, (int)(- cnt.bias), this)),
                        0, this);
                }
                let(_out1, mod_wire(wire, (int)(- cnt.bias)));
                wire = _out1;
            }
            int m = cnt.width - (cnt.sd ? 1 : 0);
            if(m > 0) {
                for(t = 0; t < m; ++t) {
                    if(t == m - 1) {
                        wire3 = _out;
                    } else {
                        // Bit-stage intermediates keep the previous stage's range unchanged,
                        // unlike shl_all, which moves it to the shifted bounds.
                        wire3 = new Wire(String.Format("{0}_{1}", name, t), wire.certain,
                            wire.minimum, wire.maximum, 0, this);
                    }
                    long q = Uty.exp2(t);
                    mod_node((int)Ops.Mow, wire3,
                        mod_wire(cnt, 1 - cnt.width + t, -t),
                        mod_wire(wire, 0, (int)(-q)), mod_wire(wire)
                    );
                    wire = wire3;
                }
            }

            // Uses the same four-corner range as shl_all, with the count limits negated before
            // ex_val. Example: a count of 2..5 with bias 0 passes amounts -5 and -2.
            _out.certain = in1.certain;
            long limit_max = cnt.maximum + cnt.bias;
            long limit_min = cnt.minimum + cnt.bias;
            /* 全ての組み合わせの内、最小の値を _out.minimum
             */
            max_min_max = BELVIFEN.Uty.ex_val(wire2.maximum, -(int)limit_max, this);
            max_min_min = BELVIFEN.Uty.ex_val(wire2.maximum, -(int)limit_min, this);
            min_max_max = BELVIFEN.Uty.ex_val(wire2.minimum, -(int)limit_max, this);
            min_max_min = BELVIFEN.Uty.ex_val(wire2.minimum, -(int)limit_min, this);
            _out.minimum = Math.Min(Math.Min(max_min_max, max_min_min), Math.Min(min_max_max, min_max_min));
            _out.maximum = Math.Max(Math.Max(max_min_max, max_min_min), Math.Max(min_max_max, min_max_min));
            _out.bias = 0;
        }
        /* >> shr_pos(out, in1, a_cnt, name);           単方向シフト右
         */

        public void shr_pos(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt, String name) {
            // Makes the same three-way split as shl_pos, built on shr_all. 0..0 also takes the
            // shr_all branch, since that test comes first.
            BELVIFEN.Wire out1 = null;
            BELVIFEN.Wire in2 = null;
            if(cnt.minimum + cnt.bias >= 0) {
                shr_all(_out, in1, cnt, name);
            } else if(cnt.maximum + cnt.bias <= 0) {
                let(_out, mod_wire(in1));
            } else {
                out1 = new Wire(String.Format("{0}_out", name), this);
                shr_all(out1, in1, cnt, name);
                in2 = simple(in1);
                _out.certain = in1.certain;
                if(out1 == null) {
                    _list.Add("*** error(shr_pos): out_p is null");
                } else if(in2 == null) {
                    _list.Add("*** error(shr_pos): in1_s is null");
                } else {
                    _out.minimum = Math.Min(out1.minimum, in2.minimum);
                    _out.maximum = Math.Max(out1.maximum, in2.maximum);
                    _out.bias = 0;
                    mod_node((int)Ops.Mow, _out, mod_wire(cnt, 1 - cnt.width), mod_wire(in2), mod_wire(out1));
                }
            }
        }
        /* << shr_neg(out, in1, a_cnt, name);           単方向シフト右
         */

        public void shr_neg(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire cnt, String name) {
            // Makes the same split as shl_neg, with shl_all for a wholly negative range. In the
            // straddling case in1 is simplified first, and mod_node receives the shifted result
            // before the unshifted input.
            BELVIFEN.Wire out1 = null;
            BELVIFEN.Wire in2 = null;
            if(cnt.maximum + cnt.bias < 0) {
                shl_all(_out, in1, cnt, name);
            } else if(cnt.minimum + cnt.bias >= 0) {
                let(_out, mod_wire(in1));
            } else {
                out1 = new Wire(String.Format("{0}_out", name), this);
                in2 = simple(in1);
                shl_all(out1, in2, cnt, name);
                _out.certain = in1.certain;
                if(out1 == null) {
                    _list.Add("*** error(shr_neg): out_n is null");
                } else if(in2 == null) {
                    _list.Add("*** error(shr_neg): in1_s is null");
                } else {
                    _out.minimum = Math.Min(out1.minimum, in2.minimum);
                    _out.maximum = Math.Max(out1.maximum, in2.maximum);
                    _out.bias = 0;
                    mod_node((int)Ops.Mow, _out, mod_wire(cnt, 1 - cnt.width), mod_wire(out1), mod_wire(in2));
                }
            }
        }
        /* >> and_not(out, in1, in2);          out = in1 << bit0 & ~ (in2 << bit0)
         */

        public BELVIFEN.Wire and_not(String name, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            // Returns a new wire from and_flag, with both operands wrapped in mod_true and only
            // the second inverted.
            BELVIFEN.Wire wire;
            wire = and_flag(name, mod_true(in1), false, mod_true(in2), true);
            return (wire);
        }

        /// <summary>
        /// The same combination as the overload above, written into an existing _out.
        /// </summary>
        public void and_not(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            and_flag(_out, mod_true(in1), false, mod_true(in2), true);
        }

        /* >> or(out, in1, in2);          out = in1 << bit0 | (in2 << bit0)
         */

        public BELVIFEN.Wire or(String name, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            // Calls or_flag with neither operand inverted.
            BELVIFEN.Wire wire;
            wire = or_flag(name, mod_true(in1), false, mod_true(in2), false);
            return (wire);
        }

        public void or(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            or_flag(_out, mod_true(in1), false, mod_true(in2), false);
        }

        /* >> or_not(out, in1, in2);          out = in1 << bit0 | ~ (in2 << bit0)
         */

        public BELVIFEN.Wire or_not(String name, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            // Calls or_flag with the second operand inverted.
            BELVIFEN.Wire wire;
            wire = or_flag(name, mod_true(in1), false, mod_true(in2), true);
            return (wire);
        }

        public void or_not(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            or_flag(_out, mod_true(in1), false, mod_true(in2), true);
        }
        /* >> and(out, in1, in2);          out = in1 << bit0 & (in2 << bit0)
         */

        public BELVIFEN.Wire and(String name, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            // Calls and_flag with neither operand inverted.
            BELVIFEN.Wire wire;
            wire = and_flag(name, mod_true(in1), false, mod_true(in2), false);
            return (wire);
        }

        public void and(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            and_flag(_out, mod_true(in1), false, mod_true(in2), false);
        }

        /* >> exor(out, in1, in2);         out = in1 << bit0 ^ (in2 << bit0)
         */

        public BELVIFEN.Wire exor(String name, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            // Calls exor_flag with neither operand inverted. Every logic wrapper here applies
            // mod_true to both inputs and leaves the first one uninverted.
            BELVIFEN.Wire wire;
            wire = exor_flag(name, mod_true(in1), false, mod_true(in2), false);
            return (wire);
        }

        public void exor(BELVIFEN.Wire _out, BELVIFEN.Wire in1, BELVIFEN.Wire in2) {
            exor_flag(_out, mod_true(in1), false, mod_true(in2), false);
        }

        /* >> ors(wire, or_nodes);
         */

        public void ors(BELVIFEN.Wire wire, BELVIFEN.OrNodes or_nodes) {
            // Drives wire from the ors(OrNodes) overload only when or_nodes has neither never nor
            // unflag_ever set. If either is set, wire becomes certain with range 0..0 and zero
            // bias. This follows the certain, minimum, maximum, bias order that set_prop is given
            // in shrb.
            if(or_nodes.never == false && or_nodes.unflag_ever == false) {
                let(wire, mod_wire(ors(or_nodes)));
            } else {
                wire.set_prop(true, 0, 0, 0);
            }
        }
    }
}
