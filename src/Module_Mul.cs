/*
 * Builds multiplier logic and a flag-combining OR network on Module, emitting gates either into
 * the current module or into a child module. Wire-level multiplication in mul first handles null,
 * zero and constant operands. It then chooses, by the use_logic_mul setting, between mull (which
 * sums shifted partial products) and mulv; the squaring path mul_sq works the same way. The
 * Link-level routines multiply mantissas and combine exponents. When either input link is not
 * certain, they write into a temporary link and normalize it into the output, with a width derived
 * from the inputs' ewidth and ssd. mmul, mmul_sq and mmulc wrap that same sequence in a child
 * module built from in-links, then connect the result with set_outlink and call finish. ors
 * reduces lists of flag terms to one wire, tracking a pending inversion on each intermediate so
 * that negations are folded into the next gate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace BELVIFEN
{
    public partial class Module
    {
        /// <summary>
        /// Returns a wire that ORs the terms of or_bits.flag_nodes and ANDs that with the negated
        /// OR of or_bits.unflag_nodes, unless the ever/never summary flags already fix the answer
        /// to a constant. Each term first becomes a FlagWire, whose flag marks that the wire
        /// carries the negation of the intended value. The terms are then OR-reduced in a balanced
        /// pairwise tree, once for the flag terms and once for the unflag terms. The final gate is
        /// chosen so that the pending inversions on both sides are resolved.
        /// </summary>
        public Wire ors(string name, OrNodes or_bits)
        {
            Wire or_out = null;
            List<FlagWire> or_in_wl = null;
            List<FlagWire> unflagged_in_wl = null;
            FlagNode or_bit = null;
            FlagNode unflagged_bit = null;
            Wire tmp_wire1, tmp_wire2;
            Wire new_or_wire = null;
            int i;
            List<FlagWire> new_or_wl;
            List<FlagWire> normal_wl = null;
            Wire out_wire, in1_wire = null;
            Wire in2_wire = null;
            Wire flip_out;
            bool flip_in1, flip_in2;

            unflagged_in_wl = null;
            unflagged_bit = null;
            tmp_wire2 = null;
            new_or_wl = null;
            new_or_wire = null;
            tmp_wire1 = null;
            out_wire = null;

            // The output is created first so that every branch, including the constant shortcuts,
            // returns this same wire.
            or_out = new_wire(name, true, 0, 1, 0);
            // unflag_ever or never fixes the result as a certain constant with value 0, since the
            // last set_prop argument is the value, as in mul's constant case. No gates are emitted
            // on this path.
            if (or_bits.unflag_ever || or_bits.never)
            {
                or_out.set_prop(true, 0, 0, 0);
                flip_out = or_out;
            }
            else if (or_bits.ever && or_bits.unflag_never)
            {
                // ever together with unflag_never yields a certain constant 1 in the same way.
                // This test runs after the constant-0 test, so unflag_ever or never wins when both
                // conditions hold.
                or_out.set_prop(true, 0, 0, 1);
                flip_out = or_out;
            }
            else
            {
                // Convert list of FlagNode to FlagWire.
                or_in_wl = new List<FlagWire>();
                // Each node becomes exactly one FlagWire. ope "in1" or "in2" takes that single
                // wire and keeps its inversion as a pending flag. Any other ope emits an AND of
                // both wires into a fresh tmp_flag.
                foreach (FlagNode flag_node in or_bits.flag_nodes)
                {
                    or_bit = flag_node;
                    if (or_bit.ope == "in1")
                    {
                        or_in_wl.Add(new FlagWire(or_bit.wire1, or_bit.inv1));
                    }
                    else if (or_bit.ope == "in2")
                    {
                        or_in_wl.Add(new FlagWire(or_bit.wire2, or_bit.inv2));
                    }
                    else
                    {
                        // With exactly one inverted input, the non-inverted wire goes first to
                        // and_not, so the result is plain and needs no pending flag.
                        tmp_wire2 = tmp_flag();
                        if (or_bit.inv1 == false && or_bit.inv2 == false)
                        {
                            and(tmp_wire2, or_bit.wire1, or_bit.wire2);
                            or_in_wl.Add(new FlagWire(tmp_wire2, false));
                        }
                        else if (or_bit.inv1 == false && or_bit.inv2 == true)
                        {
                            and_not(tmp_wire2, or_bit.wire1, or_bit.wire2);
                            or_in_wl.Add(new FlagWire(tmp_wire2, false));
                        }
                        else if (or_bit.inv1 == true && or_bit.inv2 == false)
                        {
                            and_not(tmp_wire2, or_bit.wire2, or_bit.wire1);
                            or_in_wl.Add(new FlagWire(tmp_wire2, false));
                        }
                        else
                        {
                            // With both inputs inverted, !a & !b equals !(a | b), so this emits
                            // or and marks the result as inverted. The pending inversion is
                            // absorbed by the next gate.
                            or(tmp_wire2, or_bit.wire1, or_bit.wire2);
                            or_in_wl.Add(new FlagWire(tmp_wire2, true));
                        }
                    }
                }

                // new_or_wl collects one reduction level and is reused across levels; it is
                // cleared after its contents are copied back.
                new_or_wl = new List<FlagWire>();
                // Each pass halves the list, rounding up, until one wire remains. For example, 5
                // terms reduce as 5 → 3 → 2 → 1, emitting 2 + 1 + 1 = 4 gates.
                while (or_in_wl.Count > 1)
                {
                    for (i = 0; i < or_in_wl.Count; i += 2)
                    {
                        in1_wire = or_in_wl[i].wire;
                        flip_in1 = or_in_wl[i].flag;
                        // An odd element at the end of a level is carried to the next level
                        // unchanged, keeping its pending flag.
                        if (i + 1 < or_in_wl.Count)
                        {
                            new_or_wire = tmp_flag();
                            in2_wire = or_in_wl[i + 1].wire;
                            flip_in2 = or_in_wl[i + 1].flag;
                            // Pending inversions are folded into the gate. With one inverted
                            // input, or_not receives the plain wire first and the inverted one
                            // second, and its result is plain.
                            if (flip_in1 == false && flip_in2 == false)
                            {
                                or(new_or_wire, in1_wire, in2_wire);
                                new_or_wl.Add(new FlagWire(new_or_wire, false));
                            }
                            else if (flip_in1 == false && flip_in2 == true)
                            {
                                or_not(new_or_wire, in1_wire, in2_wire);
                                new_or_wl.Add(new FlagWire(new_or_wire, false));
                            }
                            else if (flip_in1 == true && flip_in2 == false)
                            {
                                or_not(new_or_wire, in2_wire, in1_wire);
                                new_or_wl.Add(new FlagWire(new_or_wire, false));
                            }
                            else
                            {
                                // With both inputs inverted, !a | !b equals !(a & b), so an and is
                                // emitted and the new wire keeps a pending inversion. This is the
                                // dual of the term-building case above.
                                and(new_or_wire, in1_wire, in2_wire);
                                new_or_wl.Add(new FlagWire(new_or_wire, true));
                            }
                        }
                        else
                            new_or_wl.Add(new FlagWire(in1_wire, flip_in1));
                    }
                    // The level is copied back into or_in_wl rather than swapping references,
                    // because new_or_wl is cleared right after.
                    or_in_wl.Clear();
                    foreach(FlagWire w in new_or_wl)
                        or_in_wl.Add(w);
                    new_or_wl.Clear();
                }

                // With unflag_never set, the output is just the reduced flag OR. let_flag receives
                // the pending inversion of the survivor so that it is resolved during the copy.
                if (or_bits.unflag_never)
                {
                    let_flag(or_out, or_in_wl[0].wire, or_in_wl[0].flag);
                    flip_out = or_out;
                }
                else
                {
                    // Convert list of FlagNode to FlagWire.
                    unflagged_in_wl = new List<FlagWire>();
                    // Unflag terms are built exactly like the flag terms, but into separate lists,
                    // so or_in_wl[0] stays intact for the final combination.
                    foreach (FlagNode unflag_node in or_bits.unflag_nodes)
                    {
                        unflagged_bit = unflag_node;
                        if (unflagged_bit.ope == "in1")
                        {
                            unflagged_in_wl.Add(new FlagWire(unflagged_bit.wire1, unflagged_bit.inv1));
                        }
                        else if (unflagged_bit.ope == "in2")
                        {
                            unflagged_in_wl.Add(new FlagWire(unflagged_bit.wire2, unflagged_bit.inv2));
                        }
                        else
                        {
                            tmp_wire1 = tmp_flag();
                            if (unflagged_bit.inv1 == false && unflagged_bit.inv2 == false)
                            {
                                and(tmp_wire1, unflagged_bit.wire1, unflagged_bit.wire2);
                                unflagged_in_wl.Add(new FlagWire(tmp_wire1, false));
                            }
                            else if (unflagged_bit.inv1 == false && unflagged_bit.inv2 == true)
                            {
                                and_not(tmp_wire1, unflagged_bit.wire1, unflagged_bit.wire2);
                                unflagged_in_wl.Add(new FlagWire(tmp_wire1, false));
                            }
                            else if (unflagged_bit.inv1 == true && unflagged_bit.inv2 == false)
                            {
                                and_not(tmp_wire1, unflagged_bit.wire2, unflagged_bit.wire1);
                                unflagged_in_wl.Add(new FlagWire(tmp_wire1, false));
                            }
                            else
                            {
                                or(tmp_wire1, unflagged_bit.wire1, unflagged_bit.wire2);
                                unflagged_in_wl.Add(new FlagWire(tmp_wire1, true));
                            }
                        }
                    }

                    normal_wl = new List<FlagWire>();
                    // This is the same pairwise reduction as for the flag terms; the single
                    // survivor is unflagged_in_wl[0].
                    while (unflagged_in_wl.Count > 1)
                    {
                        for (int j = 0; j < unflagged_in_wl.Count; j += 2)
                        {
                            in1_wire = unflagged_in_wl[j].wire;
                            flip_in1 = unflagged_in_wl[j].flag;
                            if (j + 1 < unflagged_in_wl.Count)
                            {
                                out_wire = tmp_flag();
                                in2_wire = unflagged_in_wl[j + 1].wire;
                                flip_in2 = unflagged_in_wl[j + 1].flag;
                                if (flip_in1 == false && flip_in2 == false)
                                {
                                    or(out_wire, in1_wire, in2_wire);
                                    normal_wl.Add(new FlagWire(out_wire, false));
                                }
                                else if (flip_in1 == false && flip_in2 == true)
                                {
                                    or_not(out_wire, in1_wire, in2_wire);
                                    normal_wl.Add(new FlagWire(out_wire, false));
                                }
                                else if (flip_in1 == true && flip_in2 == false)
                                {
                                    or_not(out_wire, in2_wire, in1_wire);
                                    normal_wl.Add(new FlagWire(out_wire, false));
                                }
                                else
                                {
                                    and(out_wire, in1_wire, in2_wire);
                                    normal_wl.Add(new FlagWire(out_wire, true));
                                }
                            }
                            else
                                normal_wl.Add(new FlagWire(in1_wire, flip_in1));
                        }
                        unflagged_in_wl.Clear();
                        foreach(FlagWire w in normal_wl)
                            unflagged_in_wl.Add(w);
                        normal_wl.Clear();
                    }

                    // The gate is chosen by which side carries a pending inversion. When both
                    // sides are inverted, the stored unflag wire already holds the negated unflag
                    // OR, so and_not takes it first and the flag wire second. When only the flag
                    // side is inverted, not_and_not negates both stored wires.
                    if (or_in_wl[0].flag)
                    {
                        if (unflagged_in_wl[0].flag)
                            and_not(or_out, unflagged_in_wl[0].wire, or_in_wl[0].wire);
                        else
                            not_and_not(or_out, or_in_wl[0].wire, unflagged_in_wl[0].wire);
                    }
                    else
                    {
                        // With the flag side plain, an inverted unflag wire is used directly in an
                        // and, while a plain unflag wire is negated through and_not.
                        if (unflagged_in_wl[0].flag)
                            and(or_out, or_in_wl[0].wire, unflagged_in_wl[0].wire);
                        else
                            and_not(or_out, or_in_wl[0].wire, unflagged_in_wl[0].wire);
                    }

                    // This property update applies only to the combined result; the constant paths
                    // and the unflag_never path skip it.
                    or_out.set_prop(0, 1, 0);

                    // An empty name, as passed by the ors(OrNodes) overload, leaves the wire with
                    // the name new_wire gave it.
                    if (name != "")
                    {
                        or_out.name = name;
                    }

                    flip_out = or_out;
                }
            }

            // Whichever branch ran, the returned wire is or_out.
            return flip_out;
        }

        /// <summary>
        /// Unnamed form of ors; it passes an empty name, so the name assignment at the end of ors
        /// is skipped.
        /// </summary>
        public Wire ors(OrNodes or_nodes)
        {
            Wire ret = ors("", or_nodes);

            return ret;
        }

        /// <summary>
        /// Passes both operands through mod_true into and_flag, with the inversion flag set on
        /// each. ors uses this when both stored wires must be negated before the AND.
        /// </summary>
        public void not_and_not(Wire @out, Wire in1, Wire in2)
        {
            and_flag(@out, mod_true(in1), true, mod_true(in2), true);
        }

        public void mmul(Link @out, Link in1, Link in2, int ln)
        {
            Module m1 = null;
            Link in1l = null;
            Link in2l = null;
            Link out_l = null;
            Link out2_l = null;
            byte f_d1;
            bool temp_d1;
            int temp_i1 = 0, temp_i2, temp_i3, temp_i4;
            int trans_max_d1;

            in1l = in2l = out2_l = null;

            // The child module shares this module's _list, _eiviron and _errors, so messages and
            // settings are common to both. Inputs are reached through in-links made inside m1,
            // while out_l is created on this module.
            m1 = new Module("_mul", this, _list, _eiviron, _errors, ln);
            in1l = m1.make_inlink("in1", in1);
            in2l = m1.make_inlink("in2", in2);
            out_l = new Link("out", this);

            // When both inputs are certain, the product is written straight into out_l. Otherwise
            // it goes into a temporary link of m1 and is normalized into out_l afterwards.
            if (in1l.certain && in2l.certain)
                f_d1 = 0;
            else
                f_d1 = 1;
            temp_d1 = f_d1 != 0;

            if (temp_d1)
                out2_l = m1.tmp_link();
            else
                out2_l = out_l;

            // A fresh exponent wire is created before the mantissa product. It is then filled with
            // the sum of both exponents, or a copy of the only exponent present, or replaced by
            // null when neither input has an exponent.
            out2_l.exp = new Wire (out2_l.name + "_exp", m1);
            m1.mul(out2_l.man, in1l.man, in2l.man, ln);
            if (in1l.exp != null && in2l.exp != null)
                m1.add(out2_l.exp, m1.mod_wire(in1l.exp), m1.mod_wire(in2l.exp));
            else if (in1l.exp != null && in2l.exp == null)
                m1.let(out2_l.exp, m1.mod_wire(in1l.exp));
            else if (in1l.exp == null && in2l.exp != null)
                m1.let(out2_l.exp, m1.mod_wire(in2l.exp));
            else
                out2_l.exp = null;

            // The normalization width is one more than the uncertain input's ewidth, or than the
            // smaller ewidth when both are uncertain, plus one more if either mantissa has ssd
            // set. For example, uncertain inputs with ewidth 8 and 12 give 9, or 10 if either is
            // ssd. temp_i1 keeps its initial 0 only when both inputs are certain, a case this
            // block never sees.
            if (temp_d1)
            {
                temp_i2 = in1l.man.ewidth;
                temp_i3 = in2l.man.ewidth;
                if (in1l.certain == false && in2l.certain == false)
                {
                    temp_i2 = Math.Min(temp_i2, temp_i3);
                    temp_i1 = temp_i2 + 1;
                }
                else if (in1l.certain == false)
                {
                    temp_i1 = temp_i2 + 1;
                }
                else if (in2l.certain == false)
                {
                    temp_i1 = temp_i3 + 1;
                }

                if (in1l.man.ssd == false && in2l.man.ssd == false)
                    temp_i4 = temp_i1;
                else
                    temp_i4 = temp_i1 + 1;

                // trans_max selects norm, which takes only the width; otherwise norms also
                // receives both input mantissas.
                if (_eiviron.trans_max)
                {
                    m1.norm(out_l, out2_l, temp_i4, ln);
                }
                else
                {
                    m1.norms(out_l, out2_l, in1l.man, in2l.man, temp_i4);
                }
            }

            // An exponent that is absent or a constant zero (width 0, bias 0) is dropped, so the
            // link carries a mantissa only.
            if (out_l.exp == null || (out_l.exp.width == 0 && out_l.exp.bias == 0))
            {
                out_l.exp = null;
            }

            // The output is certain only when both inputs are. Its guaranteed_bits shifts the
            // output mantissa width by each input's excess of guaranteed_bits over its own width.
            // For example, output width 16, in1 at 10 over 8 (+2) and in2 at 7 over 8 (−1) give
            // 17.
            if (in1l.certain && in2l.certain) trans_max_d1 = 1; else trans_max_d1 = 0;
            out_l.certain = trans_max_d1 != 0;
            if (out_l.certain)
            {
                temp_i2 = in1l.guaranteed_bits - in1l.man.width;
                temp_i3 = in2l.guaranteed_bits - in2l.man.width;
                out_l.guaranteed_bits = out_l.man.width + temp_i2 + temp_i3;
            }

            // When the same link is passed as both operands, the single-input form of mul_flags is
            // used.
            if (in1 != in2)
                m1.mul_flags(out_l, in1l, in2l);
            else
                m1.mul_flags(out_l, in1l);

            // The output link is connected before finish is called on the child module.
            m1.set_outlink(@out, out_l, _list);
            m1.finish();
        }

        /// <summary>
        /// Same as the four-argument mmul, except that the normalization width is capped at
        /// out_width when that is positive, and normn is used regardless of trans_max.
        /// </summary>
        public void mmul(Link @out, Link in1, Link in2, int out_width, int ln)
        {
            Module m1 = null;
            Link in1l = null;
            Link in2l = null;
            Link out_l = null;
            Link out2_l = null;
            byte f_d1;
            bool temp_d1;
            int temp_i1, temp_i2 = 0, temp_i3, temp_i4, temp_i5, temp_i6;
            int trans_max_d1;

            in1l = in2l = out2_l = null;

            m1 = new Module("_mul", this, _list, _eiviron, _errors, ln);
            in1l = m1.make_inlink("in1", in1);
            in2l = m1.make_inlink("in2", in2);
            out_l = new Link("out", this);

            if (in1l.certain && in2l.certain)
                f_d1 = 0;
            else
                f_d1 = 1;
            temp_d1 = f_d1 != 0;

            if (temp_d1)
                out2_l = m1.tmp_link();
            else
                out2_l = out_l;

            out2_l.exp = new Wire (out2_l.name + "_exp", m1);
            m1.mul(out2_l.man, in1l.man, in2l.man, ln);
            if (in1l.exp != null && in2l.exp != null)
                m1.add(out2_l.exp, m1.mod_wire(in1l.exp), m1.mod_wire(in2l.exp));
            else if (in1l.exp != null && in2l.exp == null)
                m1.let(out2_l.exp, m1.mod_wire(in1l.exp));
            else if (in1l.exp == null && in2l.exp != null)
                m1.let(out2_l.exp, m1.mod_wire(in2l.exp));
            else
                out2_l.exp = null;

            if (temp_d1)
            {
                temp_i3 = in1l.man.ewidth;
                temp_i4 = in2l.man.ewidth;
                if (in1l.certain == false && in2l.certain == false)
                {
                    temp_i3 = Math.Min(temp_i3, temp_i4);
                    temp_i2 = temp_i3 + 1;
                }
                else if (in1l.certain == false)
                {
                    temp_i2 = temp_i3 + 1;
                }
                else if (in2l.certain == false)
                {
                    temp_i2 = temp_i4 + 1;
                }

                if (in1l.man.ssd == false && in2l.man.ssd == false)
                    temp_i5 = temp_i2;
                else
                    temp_i5 = temp_i2 + 1;

                temp_i1 = temp_i5;
                // For example, a computed width of 9 with out_width 6 gives 6; out_width 12 leaves
                // 9; and out_width 0 or less applies no cap.
                if (out_width > 0)
                {
                    if (temp_i1 < out_width)
                    {
                        temp_i6 = temp_i1;
                    }
                    else
                    {
                        temp_i6 = out_width;
                    }
                    temp_i1 = temp_i6;
                }

                // normn receives only the two links, the capped width and ln; no input mantissas
                // are passed.
                m1.normn(out_l, out2_l, temp_i1, ln);
            }

            if (out_l.exp == null || (out_l.exp.width == 0 && out_l.exp.bias == 0))
            {
                out_l.exp = null;
            }

            if (in1l.certain && in2l.certain) trans_max_d1 = 1; else trans_max_d1 = 0;
            out_l.certain = trans_max_d1 != 0;
            if (out_l.certain)
            {
                temp_i3 = in1l.guaranteed_bits - in1l.man.width;
                temp_i4 = in2l.guaranteed_bits - in2l.man.width;
                out_l.guaranteed_bits = out_l.man.width + temp_i3 + temp_i4;
            }

            if (in1 != in2)
                m1.mul_flags(out_l, in1l, in2l);
            else
                m1.mul_flags(out_l, in1l);

            m1.set_outlink(@out, out_l, _list);
            m1.finish();
        }

        /// <summary>
        /// Squares one link inside a child module "_mul_sq". mul_sq builds the mantissa square and
        /// doubler builds the exponent from the single input exponent. Only an uncertain input
        /// triggers the temporary link and normalization.
        /// </summary>
        public void mmul_sq(Link @out, Link in1, int ln)
        {
            Link in1l;
            Module m1 = null;
            Link out_l = null;
            Link out2_l = null;
            int f_d1;
            bool flatten_d1;
            int temp_i1, temp_i2, temp_i3, temp_i4;

            in1l = null;
            out_l = null;
            out2_l = null;

            m1 = new Module("_mul_sq", this, _list, _eiviron, _errors, ln);
            in1l = m1.make_inlink("in1", in1);
            out_l = new Link("out", this);

            if (in1l.certain == false)
                f_d1 = 1;
            else
                f_d1 = 0;
            flatten_d1 = f_d1 != 0;

            if (flatten_d1)
                out2_l = m1.tmp_link();
            else
                out2_l = out_l;

            out2_l.exp = new Wire (out2_l.name + "_exp", m1);
            m1.mul_sq(out2_l.man, in1l.man, ln);
            // doubler receives in1l.exp as it is, without the mod_wire wrapping used by the
            // two-operand forms.
            if (in1l.exp != null)
                m1.doubler(out2_l.exp, in1l.exp);
            else
                out2_l.exp = null;

            if (flatten_d1)
            {
                // The width is ewidth + 1, plus one more when the mantissa has ssd set; for
                // example, ewidth 7 with ssd gives 9.
                temp_i4 = in1l.man.ewidth;
                temp_i1 = temp_i4 + 1;

                if (in1l.man.ssd == true)
                    temp_i2 = temp_i1 + 1;
                else
                    temp_i2 = temp_i1;

                if (_eiviron.trans_max)
                {
                    m1.norm(out_l, out2_l, temp_i2, ln);
                }
                else
                {
                    // norms receives null for the second mantissa, since there is only one
                    // operand.
                    m1.norms(out_l, out2_l, in1l.man, null, temp_i2);
                }
            }

            if (out_l.exp == null || (out_l.exp.width == 0 && out_l.exp.bias == 0))
            {
                out_l.exp = null;
            }

            // Certainty is inherited from the single input, and the input's excess of guaranteed
            // bits counts twice. For example, a 16-wide output from an input with 10 guaranteed
            // bits over width 8 gives 16 + 2×2 = 20.
            out_l.certain = in1l.certain;
            if (out_l.certain)
            {
                temp_i3 = in1l.guaranteed_bits - in1l.man.width;
                out_l.guaranteed_bits = out_l.man.width + temp_i3 * 2;
            }

            m1.mul_flags(out_l, in1l);
            m1.set_outlink(@out, out_l, _list);
            m1.finish();
        }

        /// <summary>
        /// Squares a link with the normalization width capped at out_width when positive, always
        /// normalizing through normn.
        /// </summary>
        public void mmul_sq(Link @out, Link in1, int out_width, int ln)
        {
            Link in1l;
            Module m1 = null;
            Link out_l = null;
            Link out2_l = null;
            int f_d1;
            bool flatten_d1;
            int temp_i1, temp_i2, temp_i3, temp_i4, temp_i5;

            in1l = null;
            out_l = null;
            out2_l = null;

            m1 = new Module("_mul_sq", this, _list, _eiviron, _errors, ln);
            in1l = m1.make_inlink("in1", in1);
            out_l = new Link("out", this);

            if (in1l.certain == false)
                f_d1 = 1;
            else
                f_d1 = 0;
            flatten_d1 = f_d1 != 0;

            if (flatten_d1)
                out2_l = m1.tmp_link();
            else
                out2_l = out_l;

            out2_l.exp = new Wire (out2_l.name + "_exp", m1);
            m1.mul_sq(out2_l.man, in1l.man, ln);
            if (in1l.exp != null)
                m1.doubler(out2_l.exp, in1l.exp);
            else
                out2_l.exp = null;

            if (flatten_d1)
            {
                temp_i4 = in1l.man.ewidth;
                temp_i1 = temp_i4 + 1;

                if (in1l.man.ssd == true)
                    temp_i2 = temp_i1 + 1;
                else
                    temp_i2 = temp_i1;

                temp_i3 = temp_i2;
                // Same cap as in the five-argument mmul: the smaller of the computed width and
                // out_width, or the computed width when out_width is 0 or less.
                if (out_width > 0)
                {
                    if (temp_i3 < out_width)
                    {
                        temp_i5 = temp_i3;
                    }
                    else
                    {
                        temp_i5 = out_width;
                    }
                    temp_i3 = temp_i5;
                }
                m1.normn(out_l, out2_l, temp_i3, ln);
            }

            if (out_l.exp == null || (out_l.exp.width == 0 && out_l.exp.bias == 0))
            {
                out_l.exp = null;
            }

            out_l.certain = in1l.certain;
            if (out_l.certain)
            {
                temp_i4 = in1l.guaranteed_bits - in1l.man.width;
                out_l.guaranteed_bits = out_l.man.width + temp_i4 * 2;
            }

            m1.mul_flags(out_l, in1l);
            m1.set_outlink(@out, out_l, _list);
            m1.finish();
        }

        /// <summary>
        /// Same as the four-argument mmul, and additionally connects chkext to the link that
        /// received the raw product.
        /// </summary>
        public void mmulc(Link outext, Link chkext, Link in1ext, Link in2ext, int ln)
        {
            Module m1 = null;
            Link in1l = null;
            Link in2l = null;
            Link out_l = null;
            Link out2_l = null;
            Link chk_l = null;
            byte f_d1;
            bool temp_d1;
            int temp_i1 = 0, temp_i2, temp_i3, temp_i4;
            int trans_max_d1;

            in1l = in2l = out2_l = null;

            m1 = new Module("_mul", this, _list, _eiviron, _errors, ln);
            in1l = m1.make_inlink("in1", in1ext);
            in2l = m1.make_inlink("in2", in2ext);
            out_l = new Link("out", this);

            if (in1l.certain && in2l.certain)
                f_d1 = 0;
            else
                f_d1 = 1;
            temp_d1 = f_d1 != 0;

            if (temp_d1)
                out2_l = m1.tmp_link();
            else
                out2_l = out_l;

            // chk_l is the link before normalization. That is the temporary link when an input is
            // uncertain, or out_l itself when both are certain, in which case both external links
            // receive the same link.
            chk_l = out2_l;

            out2_l.exp = new Wire (out2_l.name + "_exp", m1);
            m1.mul(out2_l.man, in1l.man, in2l.man, ln);
            if (in1l.exp != null && in2l.exp != null)
                m1.add(out2_l.exp, m1.mod_wire(in1l.exp), m1.mod_wire(in2l.exp));
            else if (in1l.exp != null && in2l.exp == null)
                m1.let(out2_l.exp, m1.mod_wire(in1l.exp));
            else if (in1l.exp == null && in2l.exp != null)
                m1.let(out2_l.exp, m1.mod_wire(in2l.exp));
            else
                out2_l.exp = null;

            if (temp_d1)
            {
                temp_i2 = in1l.man.ewidth;
                temp_i3 = in2l.man.ewidth;
                if (in1l.certain == false && in2l.certain == false)
                {
                    temp_i2 = Math.Min(temp_i2, temp_i3);
                    temp_i1 = temp_i2 + 1;
                }
                else if (in1l.certain == false)
                {
                    temp_i1 = temp_i2 + 1;
                }
                else if (in2l.certain == false)
                {
                    temp_i1 = temp_i3 + 1;
                }

                if (in1l.man.ssd == false && in2l.man.ssd == false)
                    temp_i4 = temp_i1;
                else
                    temp_i4 = temp_i1 + 1;

                if (_eiviron.trans_max)
                {
                    m1.norm(out_l, out2_l, temp_i4, ln);
                }
                else
                {
                    m1.norms(out_l, out2_l, in1l.man, in2l.man, temp_i4);
                }
            }

            if (out_l.exp == null || (out_l.exp.width == 0 && out_l.exp.bias == 0))
            {
                out_l.exp = null;
            }

            if (in1l.certain && in2l.certain) trans_max_d1 = 1; else trans_max_d1 = 0;
            out_l.certain = trans_max_d1 != 0;
            if (out_l.certain)
            {
                temp_i2 = in1l.guaranteed_bits - in1l.man.width;
                temp_i3 = in2l.guaranteed_bits - in2l.man.width;
                out_l.guaranteed_bits = out_l.man.width + temp_i2 + temp_i3;
            }

            if (in1ext != in2ext)
                m1.mul_flags(out_l, in1l, in2l);
            else
                m1.mul_flags(out_l, in1l);

            m1.set_outlink(outext, out_l, _list);
            // The check link is connected after the output link and before finish.
            m1.set_outlink(chkext, chk_l, _list);
            m1.finish();
        }

        public void mul(Wire @out, Wire in1, Wire in2, int ln)
        {
            if (@out == null)
            {
                _list.Add(string.Format("*** error(mul): out is null. in1({0}), in2({1})", in1, in2));
                return;
            }
            // A constant zero operand yields a constant 0. A null operand also reaches this branch
            // and yields a constant 0 as well.
            if (in1 == null || in1.width == 0 && in1.bias == 0 || in2 == null || in2.width == 0 && in2.bias == 0)
            {
                // A null operand counts as certain here, so the constant 0 is certain unless a
                // present operand is uncertain.
                @out.set_prop((in1 == null || in1.certain) && (in2 == null || in2.certain), 0, 0, 0);
                return;
            }

            // With both operands constant, the product value is computed at build time by
            // Uty.mul_val on the two biases.
            if (in1.width == 0 && in2.width == 0)
            {
                @out.set_prop(in1.certain && in2.certain, 0, 0, Uty.mul_val(in1.bias, in2.bias, this));
            }
            else if (in1.width == 0)
            {
                // One constant operand goes to mulc together with the other wire and the
                // constant's bias; the certainty passed is that of the non-constant wire.
                mulc(@out, in2, in1.bias, false, in2.certain, ln);
            }
            else if (in2.width == 0)
            {
                mulc(@out, in1, in2.bias, false, in1.certain, ln);
            }
            else
            {
                // For two non-constant wires, use_logic_mul selects the gate-level mull, otherwise
                // mulv.
                if (_eiviron.use_logic_mul)
                    mull(@out, in1, in2, ln);
                else
                    mulv(@out, in1, in2, ln);
            }
        }

        /// <summary>
        /// Named form of mul. When either operand is a constant 1, the other input wire itself is
        /// returned and no wire called name is created. The caller may therefore receive one of its
        /// own inputs, or null if that input is null.
        /// </summary>
        public Wire mul(string name, Wire in1, Wire in2, int ln)
        {
            Wire out1;
            Wire out2 = null;

            if ((in1 != null && in1.width == 0 && in1.bias == 1))
            {
                out1 = in2;
                return out1;
            }
            if ((in2 != null && in2.width == 0 && in2.bias == 1))
            {
                out1 = in1;
                return out1;
            }

            // Otherwise a new wire is made in this module and filled by mul, so null and zero
            // operands are handled as in mul(Wire, ...).
            out2 = new Wire(name, this);
            mul(out2, in1, in2, ln);
            out1 = out2;
            return out1;
        }

        public void mul(Link @out, Link in1, Link in2, int ln)
        {
            Link out2 = null;
            int temp_i1 = 0, temp_i2, a1, a2;
            byte trans_max_d1;
            bool temp_d1;

            if (in1.certain && in2.certain)
                temp_d1 = false;
            else
                temp_d1 = true;

            if (temp_d1)
                out2 = tmp_link();
            else
                out2 = @out;

            out2.exp = new Wire (out2.name + "_exp", this);
            mul(out2.man, in1.man, in2.man, ln);
            if (in1.exp != null && in2.exp != null)
            {
                add(out2.exp, mod_wire(in1.exp), mod_wire(in2.exp));
            }
            else if (in1.exp != null && in2.exp == null)
                let(out2.exp, mod_wire(in1.exp));
            else if (in1.exp == null && in2.exp != null)
                let(out2.exp, mod_wire(in2.exp));
            else
                out2.exp = null;

            if (temp_d1)
            {
                a1 = simple(in1.man).ewidth;
                a2 = simple(in2.man).ewidth;
                if (in1.certain == false && in2.certain == false)
                {
                    if (a1 < a2)
                        temp_i2 = a1;
                    else
                        temp_i2 = a2;
                    temp_i1 = temp_i2 + 1;
                }
                else if (in1.certain == false)
                {
                    temp_i1 = a1 + 1;
                }
                else if (in2.certain == false)
                {
                    temp_i1 = a2 + 1;
                }

                if (in1.man.ssd == false && in2.man.ssd == false)
                    temp_i2 = temp_i1;
                else
                    temp_i2 = temp_i1 + 1;

                if (_eiviron.trans_max)
                {
                    norm(@out, out2, temp_i2, ln);
                }
                else
                {
                    norms(@out, out2, in1.man, in2.man, temp_i2);
                }
            }

            if (@out.exp == null || (@out.exp.width == 0 &&  @out.exp.bias == 0))
            {
                @out.exp = null;
            }

            // Certainty and guaranteed_bits follow the same rule as in mmul.
            if (in1.certain && in2.certain == true)
                trans_max_d1 = 1;
            else
                trans_max_d1 = 0;
            @out.certain = trans_max_d1 != 0;
            if (@out.certain)
            {
                temp_i1 = in1.guaranteed_bits - in1.man.width;
                temp_i2 = in2.guaranteed_bits - in2.man.width;
                @out.guaranteed_bits = @out.man.width + temp_i1 + temp_i2;
            }
        }

        /// <summary>
        /// As above, with the normalization width capped at out_width when positive. Unlike mmul's
        /// capped form, trans_max still chooses between norm and norms, and ewidth is read directly
        /// from the mantissas.
        /// </summary>
        public void mul(Link @out, Link in1, Link in2, int out_width, int ln)
        {
            Link out2 = null;
            int temp_i1 = 0, temp_i2, temp_i3, a1, a2;
            byte trans_max_d1;
            bool temp_d1;

            if (in1.certain && in2.certain)
                temp_d1 = false;
            else
                temp_d1 = true;

            if (temp_d1)
                out2 = tmp_link();
            else
                out2 = @out;

            out2.exp = new Wire (out2.name + "_exp", this);
            mul(out2.man, in1.man, in2.man, ln);
            if (in1.exp != null && in2.exp != null)
            {
                add(out2.exp, mod_wire(in1.exp), mod_wire(in2.exp));
            }
            else if (in1.exp != null && in2.exp == null)
                let(out2.exp, mod_wire(in1.exp));
            else if (in1.exp == null && in2.exp != null)
                let(out2.exp, mod_wire(in2.exp));
            else
                out2.exp = null;

            if (temp_d1)
            {
                a1 = in1.man.ewidth;
                a2 = in2.man.ewidth;
                if (in1.certain == false && in2.certain == false)
                {
                    if (a1 < a2)
                        temp_i2 = a1;
                    else
                        temp_i2 = a2;
                    temp_i1 = temp_i2 + 1;
                }
                else if (in1.certain == false)
                {
                    temp_i1 = a1 + 1;
                }
                else if (in2.certain == false)
                {
                    temp_i1 = a2 + 1;
                }

                if (in1.man.ssd == false && in2.man.ssd == false)
                    temp_i2 = temp_i1;
                else
                    temp_i2 = temp_i1 + 1;

                temp_i3 = temp_i2;
                if (out_width > 0)
                {
                    // For example, a computed width of 10 with out_width 8 gives 8.
                    temp_i3 = Math.Min(temp_i3, out_width);
                }

                if (_eiviron.trans_max)
                {
                    norm(@out, out2, temp_i3, ln);
                }
                else
                {
                    norms(@out, out2, in1.man, in2.man, temp_i3);
                }
            }

            if (@out.exp == null || (@out.exp.width == 0 &&  @out.exp.bias == 0))
            {
                @out.exp = null;
            }

            if (in1.certain && in2.certain == true)
                trans_max_d1 = 1;
            else
                trans_max_d1 = 0;
            @out.certain = trans_max_d1 != 0;
            if (@out.certain)
            {
                temp_i1 = in1.guaranteed_bits - in1.man.width;
                temp_i2 = in2.guaranteed_bits - in2.man.width;
                @out.guaranteed_bits = @out.man.width + temp_i1 + temp_i2;
            }
        }

        /// <summary>
        /// Multiplies two wires with gates by summing shifted partial products. Null, zero and
        /// constant operands are handled as in mul and return early. Otherwise the narrower
        /// operand, after simple, supplies the selecting bits and the wider one is the row value,
        /// so the number of partial products equals the narrower width.
        /// </summary>
        public void mull(Wire @out, Wire in1, Wire in2, int ln)
        {
            Wire naka1;
            FPWire fp;
            List<FPWire> fp_wl = null;

            naka1 = null;
            fp_wl = null;
            fp = null;

            if (@out == null)
            {
                _list.Add(string.Format("*** error(mull): out is null. in1({0}), in2({1})", in1, in2));
                return;
            }
            if (in1 == null || in1.width == 0 && in1.bias == 0 || in2 == null || in2.width == 0 && in2.bias == 0)
            {
                @out.set_prop((in1 == null || in1.certain) && (in2 == null || in2.certain), 0, 0, 0);
                return;
            }

            if (in1.width == 0 && in2.width == 0)
            {
                @out.set_prop(in1.certain && in2.certain, 0, 0, Uty.mul_val(in1.bias, in2.bias, this));
                return;
            }

            if (in1.width == 0)
            {
                // Here the certainty handed to mulc is that of the constant operand: in1 in this
                // branch, in2 in the next.
                mulc(@out, in2, in1.bias, false, in1.certain, ln);
                return;
            }

            if (in2.width == 0)
            {
                mulc(@out, in1, in2.bias, false, in2.certain, ln);
                return;
            }

            // On equal widths naka1 is simple(in2) and chu1 is simple(in1), so each operand fills
            // exactly one role.
            if (simple(in1).width > simple(in2).width)
                naka1 = simple(in1);
            else
                naka1 = simple(in2);

            Wire chu1;
            if (simple(in1).width > simple(in2).width)
                chu1 = simple(in2);
            else
                chu1 = simple(in1);

            fp_wl = new List<FPWire>();
            // For bit w of chu1, mpx picks between naka1 and a constant zero wire according to
            // that bit, and fp_wire tags the result with position w. For example, a chu1 of width
            // 3 yields three rows at positions 0, 1 and 2.
            for (int w = 0; w < chu1.width; w++)
            {
                fp = fp_wire(
                    mpx("", mod_bit(chu1, w),
                        mod_s_wire(naka1),
                        mod_s_wire(0, true)), w);

                // When chu1 is sd, its top bit carries negative weight in two's complement, so
                // that row's sign is inverted before summing.
                if (chu1.sd == true && w == chu1.width - 1)
                {
                    fp.invert_neg();
                }

                fp_wl.Add(fp);
            }

            // sum_up adds all the rows, and let copies the sum into @out.
            let(@out, sum_up(fp_wl));
        }

        /// <summary>
        /// Named form of mull, with the same constant-1 shortcut as the named mul: the other input
        /// is returned as it is.
        /// </summary>
        public Wire mull(string name, Wire in1, Wire in2, int ln)
        {
            Wire out1;
            Wire out2 = null;

            if ((in1 != null && in1.width == 0 && in1.bias == 1))
            {
                out1 = in2;
                return out1;
            }
            if ((in2 != null && in2.width == 0 && in2.bias == 1))
            {
                out1 = in1;
                return out1;
            }

            out2 = new Wire(name, this);
            mull(out2, in1, in2, ln);
            out1 = out2;
            return out1;
        }

        /// <summary>
        /// Link form built on mull. It follows mul(Link, ...) except that the exponents are always
        /// combined through add, with no separate branch for a missing exponent, and ewidth is read
        /// directly from the mantissas.
        /// </summary>
        public void mull(Link @out, Link in1, Link in2, int ln)
        {
            Link out2 = null;
            int temp_i1 = 0, temp_i2, a1, a2;
            byte trans_max_d1;
            bool temp_d1;

            if (in1.certain && in2.certain)
                temp_d1 = false;
            else
                temp_d1 = true;

            if (temp_d1)
                out2 = tmp_link();
            else
                out2 = @out;

            out2.exp = new Wire (out2.name + "_exp", this);
            mull(out2.man, in1.man, in2.man, ln);
            add(out2.exp, mod_wire(in1.exp), mod_wire(in2.exp));

            if (temp_d1)
            {
                a1 = in1.man.ewidth;
                a2 = in2.man.ewidth;
                if (in1.certain == false && in2.certain == false)
                {
                    if (a1 < a2)
                        temp_i2 = a1;
                    else
                        temp_i2 = a2;
                    temp_i1 = temp_i2 + 1;
                }
                else if (in1.certain == false)
                {
                    temp_i1 = a1 + 1;
                }
                else if (in2.certain == false)
                {
                    temp_i1 = a2 + 1;
                }

                if (in1.man.ssd == false && in2.man.ssd == false)
                    temp_i2 = temp_i1;
                else
                    temp_i2 = temp_i1 + 1;

                if (_eiviron.trans_max)
                {
                    norm(@out, out2, temp_i2, ln);
                }
                else
                {
                    norms(@out, out2, in1.man, in2.man, temp_i2);
                }
            }

            if (@out.exp == null || (@out.exp.width == 0 &&  @out.exp.bias == 0))
            {
                @out.exp = null;
            }

            if (in1.certain && in2.certain == true)
                trans_max_d1 = 1;
            else
                trans_max_d1 = 0;
            @out.certain = trans_max_d1 != 0;
            if (@out.certain)
            {
                temp_i1 = in1.guaranteed_bits - in1.man.width;
                temp_i2 = in2.guaranteed_bits - in2.man.width;
                @out.guaranteed_bits = @out.man.width + temp_i1 + temp_i2;
            }
        }

        public void mul_sq(Wire @out, Wire in1, int ln, StreamWriter file)
        {
            file.WriteLine("mul_sq start");
            file.Flush();

            // On a null @out only the start line is written, and the error uses the same "mul" tag
            // as the two-operand mul.
            if (@out == null)
            {
                _list.Add(string.Format("*** error(mul): out is null. in1({0})", in1));
                return;
            }
            if (in1 == null || in1.width == 0 && in1.bias == 0)
            {
                @out.set_prop(in1 == null || in1.certain, 0, 0, 0);
            }
            else if (in1.width == 0)
            {
                // A constant input is squared at build time by passing its bias to Uty.mul_val
                // twice.
                @out.set_prop(in1.certain, 0, 0, Uty.mul_val(in1.bias, in1.bias, this));
            }
            else
            {
                if (_eiviron.use_logic_mul)
                    mull_sq(@out, in1, ln);
                else
                    mulv_sq(@out, in1, ln);
            }

            file.WriteLine("mul_sq end");
            file.Flush();
        }

        public void mul_sq(Wire @out, Wire in1, int ln)
        {
            if (@out == null)
            {
                _list.Add(string.Format("*** error(mul): out is null. in1({0})", in1));
                return;
            }
            if (in1 == null || in1.width == 0 && in1.bias == 0)
            {
                @out.set_prop(in1 == null || in1.certain, 0, 0, 0);
                return;
            }

            if (in1.width == 0)
            {
                @out.set_prop(in1.certain, 0, 0, Uty.mul_val(in1.bias, in1.bias, this));
                return;
            }

            if (_eiviron.use_logic_mul)
                mull_sq(@out, in1, ln);
            else
                mulv_sq(@out, in1, ln);
        }

        /// <summary>
        /// Returns in1 itself when it is already sd. Otherwise it copies in1 into a new temporary
        /// wire via let and returns that copy, so in1 is left unchanged.
        /// </summary>
        public Wire force_sd(Wire in1)
        {
            Wire out1 = null;
            Wire out2;

            if (in1.sd)
            {
                out2 = in1;
            }
            else
            {
                out1 = tmp_wire();
                let(out1, mod_wire(in1));
                // The minimum of -1 is set after the copy, and on the copy only.
                out1.minimum = -1;
                out2 = out1;
            }
            return out2;
        }
    }
}
