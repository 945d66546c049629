/*
 * Builds hardware for signed arithmetic on links and wires inside a Module: subtraction of two
 * mantissa/exponent links, barrel shifts by a variable count, sign, negate and logical-not
 * helpers, and normalisation of a wide result down to a given mantissa width. Each helper sets the
 * range (minimum, maximum, bias) of its output wire before or after driving it with let, sub,
 * @add, mpx, concat or or, so later stages can size themselves from those ranges. Throughout, a
 * wire that is null, or has width 0 and bias 0, is treated as absent (constant zero). make_shift
 * chains add_shr/add_shl stages in a child "_shift" module, and the norm methods feed their shift
 * count into the exponent.
 */
namespace BELVIFEN {

  using System;

  public partial class Module {

    /// <summary>
    /// Produces L with mantissa in2.man minus in1.man after both are brought to a common exponent.
    /// The overflow, underflow and nan wires are derived from the inputs afterwards. Which input is
    /// shifted depends on whether the exponents are equal, whether each link is certain, and
    /// whether the exponent ranges already show which exponent is larger.
    /// </summary>
    public Link neg_add(string name, Link in1, Link in2) {
      Link L = new Link(name, this);
      Wire out1, out2, wf1 = null, wf2 = null, out3 = null, wk = null;
      Wire wexp_diff = null, wexp_sum = null, wg;
      OrNodes or_nodes;
      // Equal exponents need no alignment, so the mantissas are subtracted directly and in1's
      // exponent is carried over only when it is not absent.
      if (Wire.eq(in1.exp, in2.exp)) {
        sub(L.man, mod_wire(in2.man), mod_wire(in1.man));
        if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0)) {
          L.exp = new Wire(in1.name + "_exp", this);
          let(L.exp, mod_wire(in1.exp));
        }
      } else if (in1.certain && in2.certain) {
        // Here in1's exponent is never below in2's (its smallest value is at least in2's largest),
        // so in1's mantissa is shifted left by the non-negative difference and the result takes
        // in2's exponent.
        if (((in1.exp != null) ? in1.exp.s_min : 0) >= ((in2.exp != null) ? in2.exp.s_max : 0)) {
          wexp_sum = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
          out1 = shift_left("adj1", "1", in1.man, wexp_sum);
          sub(L.man, mod_wire(in2.man), mod_wire(out1));
          if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0)) {
            L.exp = new Wire(name + "_exp", true, in2.exp.minimum, in2.exp.maximum, in2.exp.bias, this);
            let(L.exp, mod_wire(in2.exp));
          }
        } else if (((in2.exp != null) ? in2.exp.s_min : 0) >= ((in1.exp != null) ? in1.exp.s_max : 0)) {
          wexp_sum = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
          out1 = shift_left("adj2", "2", in2.man, wexp_sum);
          sub(L.man, mod_wire(out1), mod_wire(in1.man));
          if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0)) {
            L.exp = new Wire(name + "_exp", true, in1.exp.minimum, in1.exp.maximum, in1.exp.bias, this);
            let(L.exp, mod_wire(in1.exp));
          }
        } else {
          // The exponent ranges overlap, so both left shifts are built and if_sgn chooses between
          // each shifted and unshifted mantissa by the sign of an exponent difference. The output
          // exponent is chosen between the two exponents by the same sign.
          wexp_diff = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
          wf1 = shift_left("adj1", "1", in1.man, wexp_diff);
          wexp_sum = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
          wf2 = shift_left("adj2", "2", in2.man, wexp_sum);
          wk = if_sgn("adj1s", wexp_sum, wf1, in1.man);
          wg = if_sgn("adj2s", wexp_diff, wf2, in2.man);
          sub(L.man, mod_wire(wg), mod_wire(wk));
          L.exp = new Wire(name + "_exp", this);
          if_sgn(L.exp, wexp_sum, in2.exp, in1.exp);
        }
      } else if (!in1.certain && !in2.certain) {
        // Uncertain links are aligned by shifting right toward the larger exponent instead of
        // left. Here in2's exponent is never below in1's, so in1's mantissa is shifted right by
        // in2.exp - in1.exp.
        if (((in1.exp != null) ? in1.exp.s_max : 0) <= ((in2.exp != null) ? in2.exp.s_min : 0)) {
          wf2 = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
          out2 = shift_right("adj1", "1", in1.man, wf2);
          sub(L.man, mod_wire(in2.man), mod_wire(out2));
          if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0)) {
            L.exp = new Wire(name + "_exp", this);
            let(L.exp, mod_wire(in2.exp));
          }
        } else if (((in2.exp != null) ? in2.exp.s_max : 0) <= ((in1.exp != null) ? in1.exp.s_min : 0)) {
          wf2 = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
          out2 = shift_right("adj2", "2", in2.man, wf2);
          sub(L.man, mod_wire(out2), mod_wire(in1.man));
          if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0)) {
            L.exp = new Wire(name + "_exp", this);
            let(L.exp, mod_wire(in1.exp));
          }
        } else {
          // Overlapping ranges again: both right shifts are built and if_sgn picks each operand
          // and the exponent by the sign of the differences.
          wexp_diff = sub("dexp1", mod_wire(in2.exp), mod_wire(in1.exp));
          wf1 = shift_right("adj1", "1", in1.man, wexp_diff);
          wexp_sum = sub("dexp2", mod_wire(in1.exp), mod_wire(in2.exp));
          wf2 = shift_right("adj2", "2", in2.man, wexp_sum);
          wk = if_sgn("adj1s", wexp_sum, wf1, in1.man);
          wg = if_sgn("adj2s", wexp_diff, wf2, in2.man);
          sub(L.man, mod_wire(wg), mod_wire(wk));
          L.exp = new Wire(name + "_exp", this);
          if_sgn(L.exp, wexp_sum, in2.exp, in1.exp);
        }
	    } else if (in1.certain && !in2.certain) {
        // With only in1 certain, in1 keeps its exponent and in2's mantissa is shifted left by
        // in2.exp - in1.exp before the subtraction.
        wexp_sum = sub("dexp2", mod_wire(in2.exp), mod_wire(in1.exp));
        wf2 = shift_left("adj2", "2", in2.man, wexp_sum);
        sub(L.man, mod_wire(wf2), mod_wire(in1.man));
        if (in1.exp != null && (in1.exp.width != 0 || in1.exp.bias != 0)) {
          L.exp = new Wire(name + "_exp", this);
          let(L.exp, mod_wire(in1.exp));
        }
      } else if (!in1.certain && in2.certain) {
        // With only in2 certain, in1's mantissa is shifted left by in1.exp - in2.exp and the
        // result keeps in2's exponent.
        wexp_diff = sub("dexp1", mod_wire(in1.exp), mod_wire(in2.exp));
        out3 = shift_left("adj1", "1", in1.man, wexp_diff);
        sub(L.man, mod_wire(in2.man), mod_wire(out3));
        if (in2.exp != null && (in2.exp.width != 0 || in2.exp.bias != 0)) {
          L.exp = new Wire(name + "_exp", this);
          let(L.exp, mod_wire(in2.exp));
        }
      }
      // Subtracting in1 swaps its flags, so L.of comes from in1's underflow and in2's overflow. It
      // is only created when at least one of these is present.
      if ((in1.uf != null && (in1.uf.width != 0 || in1.uf.bias != 0)) || (in2.of != null && (in2.of.width != 0 || in2.of.bias != 0))) {
        // If either source flag's range excludes zero it is surely set, so L.of becomes the
        // constant 1 (width 0, bias 1).
        if ((in1.uf != null && (in1.uf.s_max < 0 || in1.uf.s_min > 0)) || (in2.of != null && (in2.of.s_max < 0 || in2.of.s_min > 0))) {
          L.of = new Wire(L.name + "_of", true, 0, 0, 1, this);
        } else {
          // Otherwise L.of is a 0..1 wire driven by the one present source, or by the OR of both.
          L.of = new Wire(L.name + "_of", true, 0, 1, 0, this);
          if (in1.uf == null || (in1.uf.width == 0 && in1.uf.bias == 0)) {
            let(L.of, mod_wire(in2.of));
          } else if (in2.of == null || (in2.of.width == 0 && in2.of.bias == 0)) {
            let(L.of, mod_wire(in1.uf));
          } else {
            or(L.of, in1.uf, in2.of);
          }
        }
      }

      // Mirror of the overflow logic: L.uf comes from in1's overflow and in2's underflow.
      if ((in1.of != null && (in1.of.width != 0 || in1.of.bias != 0)) || (in2.uf != null && (in2.uf.width != 0 || in2.uf.bias != 0))) {
        if ((in1.of != null && (in1.of.s_max < 0 || in1.of.s_min > 0)) || (in2.uf != null && (in2.uf.s_max < 0 || in2.uf.s_min > 0))) {
          L.uf = new Wire(L.name + "_uf", true, 0, 0, 1, this);
        } else {
          L.uf = new Wire(L.name + "_uf", true, 0, 1, 0, this);
          if (in1.of == null || (in1.of.width == 0 && in1.of.bias == 0)) {
            let(L.uf, mod_wire(in2.uf));
          } else if (in2.uf == null || (in2.uf.width == 0 && in2.uf.bias == 0)) {
            let(L.uf, mod_wire(in1.of));
          } else {
            or(L.uf, in1.of, in2.uf);
          }
        }
      }
      // When the environment asks for nan wires, L.nan is the OR of both input nans and the new
      // overflow and underflow flags. L.of and L.uf may still be null here if neither was built.
      if (_eiviron.nan_wire) {
        or_nodes = new OrNodes();
        or_nodes.Add(in1.nan);
        or_nodes.Add(in2.nan);
        or_nodes.Add(L.of, L.uf);
        L.nan = ors(L.name + "_nan", or_nodes);
      }
      return L;
    }

    /// <summary>
    /// One stage of a right barrel shifter: bit i of cnt selects, through mpx, between win shifted
    /// right by 2^i and win unshifted, writing wou. Example: i = 2 gives a stage shift of 4.
    /// </summary>
    public void add_shr(Wire wou, Wire win, Wire cnt, int i) {
      long minimum, maximum;
      ModWire mwcnt, win_h, win_l;

      wou.bias = 0;
      int width = (int)Uty.exp2(i, "add_shr", _list);
      // Shifting right moves a value toward zero, so the output range is the input range widened
      // to include 0, with the bias dropped.
      maximum = (win.maximum > 0) ? win.maximum : 0;
      wou.maximum = maximum;
      minimum = (win.minimum < 0) ? win.minimum : 0;
      wou.minimum = minimum;
      wou.base_wire = win.base_wire;

      // cnt is narrowed to i+1 bits and moved down by i, leaving bit i as the mux select.
      mwcnt = mod_wire(cnt, i + 1 - cnt.width, -i);
      // win_h is win moved down by the stage width and resized to wou; win_l is win only resized
      // to wou.
      win_h = mod_s_wire(win, wou.width - win.width + width, -width);
      win_l = mod_s_wire(win, wou.width - win.width, 0);
      mpx(wou, mwcnt, win_h, win_l);
    }


    /// <summary>
    /// Same stage as above, but Uty.exp2 reports through the given list instead of the module's
    /// own.
    /// </summary>
    public void add_shr(Wire wou, Wire win, Wire cnt, int i, IndentedList list, Eiviron eiviron) {
      long minimum, maximum;
      ModWire mwcnt, win_h, win_l;

      wou.bias = 0;
      int width = (int)Uty.exp2(i, "add_shr", list);
      maximum = (win.maximum > 0) ? win.maximum : 0;
      wou.maximum = maximum;
      minimum = (win.minimum < 0) ? win.minimum : 0;
      wou.minimum = minimum;
      wou.base_wire = win.base_wire;

      mwcnt = mod_wire(cnt, i + 1 - cnt.width, -i);
      win_h = mod_s_wire(win, wou.width - win.width + width, -width);
      win_l = mod_s_wire(win, wou.width - win.width, 0);
      mpx(wou, mwcnt, win_h, win_l);
    }

    /// <summary>
    /// One stage of a left barrel shifter: bit i of cnt selects between win shifted left by 2^i and
    /// win unshifted.
    /// </summary>
    public void add_shl(Wire wou, Wire win, Wire cnt, int i) {
      long minimum, maximum;
      ModWire mwcnt, win_h, win_l;

      wou.bias = 0;
      int width = (int)Uty.exp2(i, "add_shl", _list);
      // Each bound is compared with its Uty.ex_val value at the stage width, and the larger
      // maximum and smaller minimum are kept. The range then covers both the shifted and the
      // unshifted case.
      maximum = (Uty.ex_val(win.maximum, width, this) > win.maximum) ? Uty.ex_val(win.maximum, width, this) : win.maximum;
      wou.maximum = maximum;
      minimum = (Uty.ex_val(win.minimum, width, this) < win.minimum) ? Uty.ex_val(win.minimum, width, this) : win.minimum;
      wou.minimum = minimum;
      wou.base_wire = win.base_wire;

      mwcnt = mod_wire(cnt, i + 1 - cnt.width, -i);
      // The positive offset moves win up by the stage width, the reverse of add_shr's negative
      // offset.
      win_h = mod_s_wire(win, wou.width - win.width - width, width);
      win_l = mod_s_wire(win, wou.width - win.width, 0);
      mpx(wou, mwcnt, win_h, win_l);
    }


    /// <summary>
    /// Same stage as above, but Uty.exp2 reports through the given list.
    /// </summary>
    public void add_shl(Wire wou, Wire win, Wire cnt, int i, IndentedList list, Eiviron eiviron) {
      long minimum, maximum;
      ModWire mwcnt, win_h, win_l;

      wou.bias = 0;
      int width = (int)Uty.exp2(i, "add_shl", list);
      maximum = (Uty.ex_val(win.maximum, width, this) > win.maximum) ? Uty.ex_val(win.maximum, width, this) : win.maximum;
      wou.maximum = maximum;
      minimum = (Uty.ex_val(win.minimum, width, this) < win.minimum) ? Uty.ex_val(win.minimum, width, this) : win.minimum;
      wou.minimum = minimum;
      wou.base_wire = win.base_wire;

      mwcnt = mod_wire(cnt, i + 1 - cnt.width, -i);
      win_h = mod_s_wire(win, wou.width - win.width - width, width);
      win_l = mod_s_wire(win, wou.width - win.width, 0);
      mpx(wou, mwcnt, win_h, win_l);
    }


    public Wire make_shift(string name, Wire in1, Wire cnt, bool right) {
      Wire out1 = new Wire(name, this);
      make_shift(out1, in1, cnt, right);
      return out1;
    }

    /// <summary>
    /// Drives out1 with in1 shifted by cnt, to the right when right is set. A constant count is
    /// handled inline. Any other count builds a chain of one stage per count bit in a child module.
    /// </summary>
    public void make_shift(Wire out1, Wire in1, Wire cnt, bool right) {
      Module shift;
      int width;
      Wire in1_w = null, cnt_w, cout = null, cout2, cin = null, cout3;
      ModWire win2;

      cout = cin = cout2 = cout3 = null;

      // A constant count has width 0, so its bias is the shift amount, negated for a right shift.
      if (cnt.width == 0) {
        width = (int)((right) ? -cnt.bias : cnt.bias);
        // A constant input stays constant: only its bias is scaled by Uty.ex_val.
        if (in1.width == 0) {
          out1.minimum = out1.maximum = 0;
          out1.bias = Uty.ex_val(in1.bias, width, this);
          return;
        }
        if (in1.bias == 0) {
          if (right) {
            out1.minimum = Uty.ex_val(in1.minimum, width, this);
            out1.maximum = Uty.ex_val(in1.maximum, width, this);
            out1.bias = 0;
          } else {
            out1.minimum = Uty.ex_val(in1.minimum, width, this);
            out1.maximum = Uty.ex_val(in1.maximum, width, this);
            out1.bias = 0;
          }
          // A plain (zero-bias) input is shifted by taking a view of in1 moved by the shift amount
          // and resized to out1's width.
          win2 = mod_wire(in1, out1.width - in1.width - width, width);
          let(out1, win2);
          return;
        }
        // A constant count with a biased variable input is logged as an error, and control then
        // continues into the general shifter below.
        _list.Add("*** error(make_shift): in1 should be simple");
      }

      // The child module gets copies of in1 and cnt as in-ports and an "out" wire. Each stage's
      // output feeds the next stage's input.
      shift = new Module("_shift", this, _list, _eiviron, _errors, ln);

      in1_w = new Wire("in1", shift);
      in1_w.copy(in1);
      shift.add_inport(in1, in1_w);
      cnt_w = new Wire("cnt", shift);
      cnt_w.copy(cnt);
      shift.add_inport(cnt, cnt_w);
      cout2 = new Wire("out", shift);

      if (right) {
        cout3 = in1_w;
        // Right shifts run from the top count bit down, so the last stage (i = 0) drives the out
        // wire. Intermediate stages are named wk_0, wk_1, ...
        for (int i = cnt_w.width - 1; i >= 0; --i) {
          if (i != 0) {
            cout = new Wire(String.Format("wk_{0}", cnt_w.width - 1 - i), in1_w.certain, shift);
          }
          else {
            cout = cout2;
          }
          // For a signed count the top bit stands for a negative weight, so that stage shifts the
          // other way (left).
          if (i == cnt_w.width - 1 && cnt_w.sd) {
            shift.add_shl(cout, cout3, cnt_w, i);
          }
          else {
            shift.add_shr(cout, cout3, cnt_w, i);
          }
          cout3 = cout;
        }
      }
      else {
        cin = in1_w;
        // Left shifts run from bit 0 upward and the top-bit stage drives the out wire. For a
        // signed count that stage shifts right instead.
        for (int i = 0; i < cnt_w.width; ++i) {
          if (i == cnt_w.width - 1) {
            cout = cout2;
          } else {
            cout = new Wire(String.Format("wk_{0}b", i), in1_w.certain, shift);
          }
          if (i == cnt_w.width - 1 && cnt_w.sd) {
            shift.add_shr(cout, cin, cnt_w, i);
          } else {
            shift.add_shl(cout, cin, cnt_w, i);
          }
          cin = cout;
        }
      }
      // The out wire's certain flag is copied from in1 before it is bound to out1 and the child
      // module is finished.
      cout2.certain = in1_w.certain;
      shift.add_outport(out1, cout2);

      shift.finish();
    }

    /// <summary>
    /// Sign of a product-like result: if one input is absent, the sign of the other is passed on.
    /// Otherwise the XOR of both top bits is taken.
    /// </summary>
    public Wire make_exor_sgn(string name, Wire in1, Wire in2) {
      Wire out1 = null;
      if (in1 == null || (in1.width == 0 && in1.bias == 0)) {
        out1 = let(name, mod_sgn(in2));
      } else if (in2 == null || (in2.width == 0 && in2.bias == 0)) {
        out1 = let(name, mod_sgn(in1));
      } else {
        out1 = exor_flag(name, in1.msb(), false, in2.msb(), false);
      }
      return out1;
    }

    /// <summary>
    /// Negation mirrors the range and the bias. Example: in1 range 2..5 with bias 1 gives out1
    /// range -5..-2 with bias -1.
    /// </summary>
    public void make_neg(Wire out1, Wire in1) {
      out1.minimum = -in1.maximum;
      out1.maximum = -in1.minimum;
      out1.bias = -in1.bias;
      let(out1, mod_wire(in1), true);
    }


    /// <summary>
    /// Inverts the given view in place before driving out1, so the caller's ModWire is changed.
    /// </summary>
    public void make_not(Wire out1, ModWire in1) {
      in1.invert_not();
      let(out1, in1);
    }

    /// <summary>
    /// Logical NOT: out1 becomes 1 when in1 is zero and 0 otherwise.
    /// </summary>
    public void make_not(Wire out1, Wire in1) {
      ModWire win;

      if (out1 == null) {
        _list.Add(String.Format("*** error(make_not): out is null. in1({0})", in1));
      } else if (in1 == null || in1.width == 0) {
        if (in1 == null || (in1.width == 0 && in1.bias == 0)) {
          // An absent input is zero, so out1 is the constant 1. A width-0 input with nonzero bias
          // is a nonzero constant, so out1 is the constant 0.
          out1.set_prop(0, 0, 1);
        } else {
          out1.set_prop(0, 0, 0);
        }
      } else {
        // A variable input is reduced with OR over all its bits and then inverted, giving a 0..1
        // result.
        out1.set_prop(0, 1, 0);
        win = mod_wire(in1, 0, 0);
        win.set_redor();
        win.invert_not();
        let(out1, win);
      }
    }

    /// <summary>
    /// Adds the sign of in2 to in1: the top bit of a negative in2 raises in1 by one. Biased inputs
    /// are logged as errors but still processed.
    /// </summary>
    public void make_add_sgn(Wire out1, Wire in1, Wire in2) {
      ModWire win1, win2;

      win1 = win2 = null;
      if (out1 == null) {
        _list.Add(String.Format("*** error(make_add_sgn): out is null. in1({0}), in2({1})", in1, in2));
      } else {
        if ((in1 != null && in1.bias != 0) || (in2 != null && in2.bias != 0)) {
          _list.Add(String.Format("*** error(make_add_sgn): in1({0}) or in2({1}) has bias", in1, in2));
        }
        // Both absent gives the certain constant 0.
        if (((in1 == null || (in1.width == 0 && in1.bias == 0)) && ((in2 == null || (in2.width == 0 && in2.bias == 0))))) {
          out1.set_prop(true, 0, 0, 0);
        } else if (in2 == null || ((in2.width == 0 && in2.bias == 0) || !in2.sd)) {
          let(out1, mod_wire(in1));
          out1.minimum = in1.minimum;
          out1.maximum = in1.maximum;
          out1.bias = 0;
        } else if (in1 == null || (in1.width == 0 && in1.bias == 0)) {
          out1.set_prop(true, 0, 1, 0);
          let(out1, in2.msb());
        } else {
          // The maximum grows by one for the possible added sign. win2 moves in2 down so only its
          // top bit remains, and subtracting that view adds the sign.
          out1.minimum = in1.minimum;
          out1.maximum = in1.maximum + 1;
          out1.bias = 0;
          win1 = mod_wire(in1, out1.width - in1.width, 0);
          win2 = mod_wire(in2, out1.width - 1, 1 - in2.width);
          sub(out1, win1, win2);
        }
        // When both inputs are the same wire, the output shares its base wire.
        if (ReferenceEquals(in1, in2)) {
          out1.base_wire = in1.base_wire;
        }
      }
    }


    /// <summary>
    /// Normalises res into out_width mantissa bits using j = log2(res.width - out_width) stages.
    /// The shift performed is collected bit by bit in dout, which is added to res_exp to form
    /// out_link's exponent.
    /// </summary>
    public void make_norm2(Link out_link, Wire res, int out_width, Wire res_exp) {
      int i, j, k, width, shift_cnt;
      Wire out_wk, dout, win, dn, cn;
      ModWire mask1, mask2, y1, y2, z1, z2;
      out_wk = win = dout = dn = null;

      if (out_link == null) {
        _list.Add(String.Format("*** error(make_norm2): out is null. res({0})", res));
      } else {

        win = res;
        dout = null;
        if (out_width < res.width) {
          // Example: res.width 12 and out_width 8 give a difference of 4. If log2 yields 2, stage
          // i = 1 has k = 9 and shifts by 2, then stage i = 0 has k = 8 and shifts by 1.
          j = Uty.log2(res.width - out_width);
          if (!win.sd) {
            /* round to zero algorithm in two's complement */
            for (i = j - 1; i >= 0; --i) {
              k = (int)(out_width + Uty.exp2(i, "make_norm", _list) - 1);
              width = (int)Uty.exp2(i, "make_norm:cnt", _list);
              shift_cnt = win.width - k;
              if (i != 0) {
                out_wk = new Wire(String.Format("wn_{0}", j - i), true, 0, Uty.exp2(k, "make_norm:out", _list) - 1, 0, this);
              } else {
                out_wk = out_link.man;
                out_link.man.set_prop(0, Uty.exp2(k, "make_norm:out2", _list) - 1, 0);
              }
              // mask1 and mask2 are the OR over the bits of win at position k and above. Any set
              // bit there means the value does not fit in k bits.
              mask1 = mod_wire(win, 0, -k);
              mask1.set_redor();
              mask2 = mod_wire(win, 0, -k);
              mask2.set_redor();
              // When the mask is set, win moved down by 2^i is taken; otherwise win is cut to its
              // low k bits. Either way out_wk is k bits wide and becomes the next stage's win.
              mpx(out_wk, mask1, mod_s_wire(win, 0, -width), mod_s_wire(win, -shift_cnt, 0));

              dn = new Wire(String.Format("dn_{0}", j - i), true, this);
              if (dout != null) {
                // Each stage appends its mask bit below the previous count, so the range doubles
                // plus one: 0..1, then 0..3, then 0..7.
                dn.set_prop(0, Uty.mul_val(dout.maximum, 2, this) + 1, 0);
                concat(dn, mod_wire(dout), mask2);
                dn.set_prop(0, Uty.mul_val(dout.maximum, 2, this) + 1, 0);
              } else {
                dn.set_prop(0, 1, 0);
                let(dn, mask2);
                dn.set_prop(0, 1, 0);
              }

              win = out_wk;
              dout = dn;
            }
          } else {
            /* round to zero algorithm by sign-magnitude */
            for (i = j - 1; i >= 0; --i) {
              k = (int)(out_width + Uty.exp2(i, "make_norm:k", _list) - 1);
              width = (int)Uty.exp2(i, "make_norm:kcnt", _list);
              shift_cnt = win.width - k;
              if (i != 0) {
                out_wk = new Wire(String.Format("wn_{0}", j - i), true, -Uty.exp2(k, "make_norm:2", _list) / 2, Uty.exp2(k, "make_norm:3", _list) / 2 - 1, 0, this);
              } else {
                out_wk = out_link.man;
                out_link.man.set_prop(-Uty.exp2(k, "make_norm:4", _list) / 2, Uty.exp2(k, "make_norm:5", _list) / 2 - 1, 0);
              }

              // In the signed case a value fits in k bits when its bits from k-1 upward are all 0
              // or all 1. The OR and AND reductions detect these two cases, and cn combines them
              // to decide the shift.
              y1 = mod_wire(win, 0, 1 - k);
              y1.set_redor();

              y2 = mod_wire(win, 0, 1 - k);
              y2.set_redand();

              cn = and_flag(String.Format("cn_{0}", j - i), y1, false, y2, true);

              z1 = mod_s_wire(win, 0, -width);
              z2 = mod_s_wire(win, -shift_cnt, 0);
              mpx(out_wk, mod_wire(cn), z1, z2);

              dn = new Wire(String.Format("dn_{0}", j - i), true, 0, Uty.exp2(j - i, "make_norm:6", _list) - 1, 0, this);
              // If and_flag gives no wire, the count is carried on from dout, or stays null on the
              // first stage.
              if (cn == null) {
                if (dout != null) {
                  let(dn, mod_wire(dout, 1));
                } else {
                  dn = null;
                }
              } else if (dout != null) {
                dn.set_prop(0, Uty.mul_val(dout.maximum, 2, this) + 1, 0);
                concat(dn, mod_wire(dout), mod_wire(cn));
                dn.set_prop(0, Uty.mul_val(dout.maximum, 2, this) + 1, 0);
              } else {
                dn.set_prop(0, 1, 0);
                let(dn, mod_wire(cn));
                dn.set_prop(0, 1, 0);
              }

              win = out_wk;
              dout = dn;
            }
          }
        }
        else {
          out_link.man.copy(res);
          if (res != null) {
            let(out_link.man, mod_wire(res));
          }
        }

        // The exponent is built only when res_exp or a shift count is present; otherwise
        // out_link.exp is cleared.
        if ((res_exp != null && (res_exp.width != 0 || res_exp.bias != 0)) || (dout != null && (dout.width != 0 || dout.bias != 0))) {
          if (out_link.exp == null) {
            out_link.exp = new Wire(out_link.name + "_exp", this);
          }
          if (res_exp != null) {
            if (dout != null) {
              // Lowering dout's minimum to -1 makes it signed like res_exp before they are added.
              if (res_exp.sd && !dout.sd) {
                dout.minimum = -1;
              }
              @add(out_link.exp, mod_wire(res_exp), mod_wire(dout));
            } else {
              let(out_link.exp, mod_wire(res_exp));
            }
            // The exponent's maximum is raised by res.width - out_width, the largest shift the
            // stages can add.
            width = res.width - out_width;
            out_link.exp.minimum = res_exp.minimum;
            out_link.exp.bias = res_exp.bias;
            if (width > 0) {
              out_link.exp.maximum = res_exp.maximum + width;
            } else {
              out_link.exp.maximum = res_exp.maximum;
            }
          } else {
            // Without res_exp the exponent is the shift count alone, with range 0 up to res.width
            // - out_width.
            let(out_link.exp, mod_wire(dout));
            width = res.width - out_width;
            if (width > 0) {
              out_link.exp.maximum = width;
            } else {
              out_link.exp.maximum = 0;
            }
            out_link.exp.minimum = 0;
            out_link.exp.bias = 0;
          }
        } else {
          out_link.exp = null;
        }
      }
    }

    /// <summary>
    /// Same normalisation as make_norm2, but the base exponent is formed here as exp1 - exp2 when
    /// use_diff is set, or exp1 + exp2 otherwise, before the shift count is added.
    /// </summary>
    public void make_norm(Link out1, Wire res, int out_width, Wire exp1, Wire exp2, bool use_diff) {
      int i, j, k, width;
      Wire out_w, dout, win, dn, cn;
      out_w = win = dout = dn = null;
      ModWire mask1;

      if (out1 == null) {
        _list.Add(String.Format("*** error(make_norm): out is null. res({0})", res));
      } else {

        win = res;
        dout = null;
        if (out_width < res.width) {
          j = Uty.log2(res.width - out_width);
          if (!win.sd) {
            /* round to zero algorithm in two's complement */
            for (i = j - 1; i >= 0; --i) {
              k = (int)(out_width + Uty.exp2(i, "make_norm", _list) - 1);
              width = (int)Uty.exp2(i, "make_norm:cnt", _list);
              if (i == 0) {
                out_w = out1.man;
                out1.man.set_prop(0, Uty.exp2(k, "make_norm:out2", _list) - 1, 0);
              } else {
                out_w = new Wire(String.Format("wn_{0}", j - i), true, 0, Uty.exp2(k, "make_norm:out", _list) - 1, 0, this);
              }
              mask1 = mod_wire(win, 0, -k);
              mask1.set_redor();
              mpx(out_w, mask1, mod_s_wire(win, 0, -width), mod_s_wire(win, -(int)(win.width - k), 0));

              // The unsigned count is grown by concatenating each stage's mask bit below the
              // previous count, each stage getting a new dn_ wire.
              if (dout != null) {
                dout = concat(String.Format("dn_{0}", j - i), mod_wire(dout), mask1);
              }
              else {
                dout = let(String.Format("dn_{0}", j - i), mask1);
              }

              win = out_w;
            }

          } else {
            /* round to zero algorithm by sign-magnitude */
            for (i = j - 1; i >= 0; --i) {
              k = (int)(out_width + Uty.exp2(i, "make_norm:k", _list) - 1);
              width = (int)Uty.exp2(i, "make_norm:kcnt", _list);
              if (i == 0) {
                out_w = out1.man;
                out1.man.set_prop(-Uty.exp2(k, "make_norm:4", _list) / 2, Uty.exp2(k, "make_norm:5", _list) / 2 - 1, 0);
              } else {
                out_w = new Wire(String.Format("wn_{0}", j - i), true, -Uty.exp2(k, "make_norm:2", _list) / 2, Uty.exp2(k, "make_norm:3", _list) / 2 - 1, 0, this);
              }

              ModWire y1 = mod_wire(win, 0, 1 - k);
              y1.set_redor();         // or(win[out_width]:win[out_width+1]:...:win[in_width])

              ModWire y2 = mod_wire(win, 0, 1 - k);
              y2.set_redand();        // and(win[out_width]:win[out_width+1]:...:win[in_width])

              cn = and_flag(String.Format("cn_{0}", j - i), y1, false, y2, true);

              mpx(out_w, mod_wire(cn), mod_s_wire(win, 0, -width), mod_s_wire(win, -(int)(win.width - k), 0));

              dn = new Wire(String.Format("dn_{0}", j-i),true, 0, Uty.exp2(j-i, "make_norm:6", _list) - 1, 0, this);

              if (dout != null) {
                dn.set_prop(0, Uty.mul_val(dout.maximum, 2, this) + 1, 0);
                concat(dn, mod_wire(dout), mod_wire(cn));
                dn.set_prop(0, Uty.mul_val(dout.maximum, 2, this) + 1, 0);
              }
              else {
                dn.set_prop(0, 1, 0);
                let(dn, mod_wire(cn));
                dn.set_prop(0, 1, 0);
              }

              win = out_w;
              dout = dn;
            }
          }
        } else {
          out1.man.copy(res);

          if (res != null) {
            let(out1.man, mod_wire(res));
          }
        }

        // The exponent is built when either exponent input or the count is present; otherwise
        // out1.exp is cleared.
        if ((exp1 != null && (exp1.width != 0 || exp1.bias != 0)) || (exp2 != null && (exp2.width != 0 || exp2.bias != 0)) || (dout != null && (dout.width != 0 || dout.bias != 0))) {
          if (out1.exp == null) {
            out1.exp = new Wire("out_exp", this);
          }
          if (dout != null) {
            Wire exp3;
            // With a count present, the combined exponent is first formed as dif_exp or sum_exp
            // and the count is added to it.
            if (use_diff) {
              exp3 = sub("dif_exp", mod_wire(exp1), mod_wire(exp2));
            }
            else {
              exp3 = @add("sum_exp", mod_wire(exp1), mod_wire(exp2));
            }
            // An unsigned count is given minimum -1 so it matches a signed exponent in the add.
            if (exp3.sd && !dout.sd) {
              dout.minimum = -1;
            }
            @add(out1.exp, mod_wire(exp3), mod_wire(dout));
          }
          else {
            if (use_diff) {
              sub(out1.exp, mod_wire(exp1), mod_wire(exp2));
            }
            else {
              @add(out1.exp, mod_wire(exp1), mod_wire(exp2));
            }
          }
        } else {
          out1.exp = null;
        }
      }
    }

  }
}
