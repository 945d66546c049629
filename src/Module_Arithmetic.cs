/*
 * Builds multiplier logic in the module's node graph. mulv and mulv_sq multiply wires through a
 * MUL node. mul_pow2 and mulc turn a constant factor into a shift, into a set of shifted additions
 * and subtractions, or into a constant. mull_sq squares a wire by shift-and-add over its bits.
 * Each void form fills a caller-supplied output and logs to _list when that output is null, and
 * each named form returns a wire built by let/let_neg or by the void form.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace BELVIFEN
{
  public partial class Module
  {
    public void mulv(Wire out_, Wire in1, Wire in2, int ln)
    {
      long x1;
      long x2;
      long x3;
      long n;
      Wire w1 = null;
      Wire w2 = null;
      Wire t1 = null;
      Wire t2 = null;

      if (out_ == null)
      {
        _list.Add(String.Format("*** error(mulv): out is null. in1({0}), in2({1})",in1,in2));
      }
      else
      {
        t1 = simple(in1);
        t2 = simple(in2);

        // When either operand has sd set, the other is passed through force_sd so both carry it
        // before the corner products are taken.
        w1 = t2.sd ? force_sd(t1) : t1;
        w2 = t1.sd ? force_sd(t2) : t2;

        x1 = Uty.mul_val(w1.minimum,w2.minimum,this);
        x2 = Uty.mul_val(w1.minimum,w2.maximum,this);
        x3 = Uty.mul_val(w1.maximum,w2.minimum,this);
        n  = Uty.mul_val(w1.maximum,w2.maximum,this);

        // The range is the smallest and largest of the four corner products, widened to take in 0:
        // operands [2,3] and [4,5] give 8, 10, 12 and 15, so the output range is [0,15]. The
        // output is certain only when both inputs are.
        out_.set_prop((w1.certain && w2.certain),
                      Math.Min(((Math.Min(x1,x2) < Math.Min(x3,n)) ?
                        Math.Min(x1,x2) : Math.Min(x3,n)),0),
                      Math.Max(((Math.Max(x1,x2) > Math.Max(x3,n)) ?
                        Math.Max(x1,x2) : Math.Max(x3,n)),0),0);

        // The MUL node gets the operands after force_sd, the same forms the range was computed
        // from.
        mod_node(Node.MUL,out_,mod_wire(w1),mod_wire(w2));
      }
    }

    /// <summary>
    /// Creates the output wire under the given name in this module, fills it through the void mulv
    /// and returns it.
    /// </summary>
    public Wire mulv(string name, Wire in1, Wire in2, int ln)
    {
      Wire w1 = null;

      w1 = new Wire(name,this);
      mulv(w1,in1,in2,ln);
      return w1;
    }

    /// <summary>
    /// Squares one wire from only min*min and max*max, widened to take in 0: a range of [-3,2]
    /// gives 9 and 4, so the output range is [0,9]. The same wire feeds both MUL inputs through two
    /// mod_wire calls.
    /// </summary>
    public void mulv_sq(Wire out_, Wire in1, int ln)
    {
      long x1;
      long n1;
      Wire w1 = null;
      Wire t1 = null;

      if (out_ == null)
      {
        _list.Add(String.Format("*** error(mulv_sq): out is null. in1({0})",in1));
      }
      else
      {
        t1 = simple(in1);
        w1 = t1;

        x1 = Uty.mul_val(w1.minimum,w1.minimum,this);
        n1 = Uty.mul_val(w1.maximum,w1.maximum,this);
      
        out_.set_prop(w1.certain,
                      ((x1 < Math.Min(n1,0)) ?
                        x1 : Math.Min(n1,0)),
                      ((x1 > Math.Max(n1,0)) ?
                        x1 : Math.Max(n1,0)),0);

        mod_node(Node.MUL,out_,mod_wire(w1),mod_wire(w1));
      }
    }

    /// <summary>
    /// Multiplies by a power of two as a left shift by its exponent, negated when neg_val is set.
    /// The output is certain only when both the input and the flag are.
    /// </summary>
    public void mul_pow2(Wire out_, Wire in1, int pow_val,
                         [MarshalAs(UnmanagedType.U1)]bool neg_val,
                         [MarshalAs(UnmanagedType.U1)]bool certain, int ln)
    {
      if (out_ == null)
      {
        _list.Add(String.Format("*** error(mul_pow2): out is null. in1({0}), pow_val({1})",in1,pow_val));
      }
      else
      {
        // The shift is Uty.log2(pow_val-1); with log2 counting bits, pow_val 8 gives log2(7) = 3.
        if (neg_val)
          let_neg(out_, mod_wire(in1,Uty.log2(pow_val-1)));
        else
          let(out_, mod_wire(in1,Uty.log2(pow_val-1)));

        out_.certain = (in1.certain && certain);
      }
    }

    public Wire mul_pow2(string name, Wire in1, int pow_val,
                         [MarshalAs(UnmanagedType.U1)]bool neg_val,
                         [MarshalAs(UnmanagedType.U1)]bool certain, int ln)
    {
      Wire out_ = null;

      // A pow_val below 1 is only logged, and the cases below still run.
      if (pow_val <= 0)
        _list.Add(String.Format("*** error(mul_pow2): pow_val({0}) < 1",pow_val));

      // For pow_val 1 or less nothing is shifted. Without negation, in1 itself is returned, name
      // goes unused and the certain argument is not applied. With negation, a negated copy is
      // made.
      if (pow_val <= 1 && (!neg_val))
      {
        out_ = in1;
      }
      else if (pow_val <= 1 && neg_val)
      {
        out_ = let_neg(name, mod_wire(in1));
      }
      else
      {
        if (neg_val)
          out_ = let_neg(name, mod_wire(in1,Uty.log2(pow_val-1)));
        else
          out_ = let(name, mod_wire(in1,Uty.log2(pow_val-1)));

        // The certain argument is combined with in1's flag only on the shifted path.
        out_.certain = (in1.certain && certain);
      }

      return out_;
    }

    /// <summary>
    /// Multiplies by a constant. A negative constant is made positive and flips neg_val. Zero gives
    /// a constant 0 output.
    /// </summary>
    public void mulc(Wire out_, Wire in1, long const_val,
                     [MarshalAs(UnmanagedType.U1)]bool neg_val,
                     [MarshalAs(UnmanagedType.U1)]bool certain, int ln)
    {
      int n;
      int i;
      bool f;
      Parts tp = null;
      List<PartsBox> lpb = null;
      List<FPWire> lfpw = null;

      if (out_ == null)
      {
        _list.Add(String.Format("*** error(mulc): out is null. in1({0}), const_val({1})",in1,const_val));
      }
      else
      {
        // Folding the sign into neg_val leaves const_val as a magnitude, so -6 becomes 6 with
        // neg_val flipped.
        if (const_val < 0)
        {
          const_val = -const_val;
          neg_val = neg_val ? false : true;
        }

        // base_wire is copied from in1 for every nonzero constant; the zero case leaves it
        // untouched.
        if (const_val > 0)
          out_.base_wire = in1.base_wire;

        if (const_val == 0)
        {
          // A zero constant gives the constant 0, certain by the certain argument alone, with no
          // node built.
          out_.set_prop(certain,0,0,0);
        }
        else if (const_val == 1)
        {
          if (neg_val)
            let_neg(out_, mod_wire(in1));
          else
            let(out_, mod_wire(in1));
        }
        else if (Uty.is_pow2(const_val))
        {
          // Uty.log2 counts bits, so log2(const_val-1) is the power of two, as in mul_pow2.
          if (neg_val)
            let_neg(out_, mod_wire(in1,Uty.log2(const_val-1)));
          else
            let(out_, mod_wire(in1,Uty.log2(const_val-1)));
        }
        else
        {
          // Any other magnitude is split by PartsBox.generate into boxes of parts, with duplicates
          // removed. Each part after the first in a box is built from the fp_wire of cur_parts and
          // of curs_parts, the latter shifted by s_cnt.
          lpb = PartsBox.generate(const_val,_list,_eiviron);
          PartsBox.remove_dup(lpb);

          lfpw = new List<FPWire>();

          foreach (PartsBox pb_ in lpb)
          {
            for (i = 0;i < pb_.box.Count;i++)
            {
              tp = pb_.box[i];

              mod_parts(tp);

              // Only the last part of a box takes the box's pre_shift, added to both operand
              // shifts; in a one-part box, in1 itself is shifted by pre_shift.
              n = ((i == (pb_.box.Count - 1)) ? tp.pre_shift : 0);

              if (i == 0)
              {
                tp.fp_wire = fp_wire(simple(in1),n);
              }
              else
              {
                f = (tp.alt_parts == null);
                if (tp.use_diff)
                {
                  // The operand with the larger value goes first: cur value 7 against curs value 1
                  // with s_cnt 3 compares 7 with 8, so curs shifted by 3 is the minuend and cur
                  // the subtrahend.
                  if (tp.cur_parts.value >= (tp.curs_parts.value << tp.s_cnt))
                    fp_sub(tp.fp_wire,fp_wire(tp.cur_parts.fp_wire,n),
                                      fp_wire(tp.curs_parts.fp_wire,(tp.s_cnt+n)),f);
                  else
                    fp_sub(tp.fp_wire,fp_wire(tp.curs_parts.fp_wire,(tp.s_cnt+n)),
                                      fp_wire(tp.cur_parts.fp_wire,n),f);
                }
                else
                  fp_add(tp.fp_wire,fp_wire(tp.cur_parts.fp_wire,n),
                                    fp_wire(tp.curs_parts.fp_wire,(tp.s_cnt+n)),f);
              }

              // Only each box's final fp_wire is collected; sum_up adds the boxes' results, and
              // the sum is copied or negated into out_.
              if (i == (pb_.box.Count - 1))
                lfpw.Add(tp.fp_wire);
            }
          }

          if (neg_val)
          {
            let_neg(out_,sum_up(lfpw));
          }
          else
          {
            let(out_,sum_up(lfpw));
          }

          // The output is certain only when in1 and the certain argument both are.
          out_.certain = (in1.certain && certain);
        }
      }
    }

    public Wire mulc(string name, Wire in1, long const_val,
                     [MarshalAs(UnmanagedType.U1)]bool neg_val,
                     [MarshalAs(UnmanagedType.U1)]bool certain, int ln)
    {
      Wire out_ = null;

      // A power-of-two magnitude goes to mul_pow2. The magnitude is passed through, and a
      // negative constant flips neg_val.
      if (Uty.is_pow2((const_val >= 0) ? const_val : -const_val))
      {
        out_ = mul_pow2(name, in1, (int)((const_val >= 0) ? const_val : -const_val),
                        (const_val < 0) ? !neg_val : neg_val, certain, ln);
      }
      else
      {
        out_ = new Wire(name,this);
        mulc(out_, in1, const_val, neg_val, certain, ln);
      }

      return out_;
    }

    /// <summary>
    /// Squares a wire by shift-and-add: for each bit n of the operand, a multiplexer picks the
    /// operand or the constant 0, and the pick is weighted by a shift of n.
    /// </summary>
    public void mull_sq(Wire out_, Wire in1, int ln)
    {
      int n;
      FPWire fpw = null;
      Wire w1 = null;
      Wire w2 = null;
      List<FPWire> lfpw = null;

      if (out_ == null)
      {
        _list.Add(String.Format("*** error(mull): out is null. in1({0})",in1));
      }
      else if ((in1 == null) || (in1.width == 0 && in1.bias == 0))
      {
        // A null input or the constant 0 (width 0, bias 0) gives 0; a null input counts as
        // certain.
        out_.set_prop((in1 == null) || in1.certain,0,0,0);
      }
      else if (in1.width == 0)
      {
        // A width-0 input is the constant bias, so the result is bias squared: bias 3 gives 9.
        out_.set_prop(in1.certain,0,0,Uty.mul_val(in1.bias,in1.bias,this));
      }
      else
      {
        w1 = simple(in1);
        w2 = simple(in1);

        lfpw = new List<FPWire>();

        for (n = 0;n < w2.width;n++)
        {
          fpw = fp_wire(mpx("",mod_bit(w2,n),
                              mod_s_wire(w1),
                              mod_s_wire(0,true)),n);

          // When sd is set, only the top bit's partial product gets invert_neg before the sum.
          if (w2.sd && n == (w2.width - 1))
            fpw.invert_neg();

          lfpw.Add(fpw);
        }

        // sum_up adds the width partial products, and let copies the sum into out_.
        let(out_,sum_up(lfpw));
      }
    }
  }
}
