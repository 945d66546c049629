/*
 * Builds staged shifters that normalize a link holding a mantissa and an exponent. norm and normn
 * cut the mantissa's significant width down to width through a chain of power-of-two stages,
 * largest first. Each stage tests a reduction flag on the current mantissa, and on that flag
 * multiplexers choose between the mantissa shifted by the stage amount with the exponent raised by
 * the same amount, or both unchanged. norm builds its stages in a child module named _norm, normn
 * in this module. norms and normd run a like chain over a coefficient made from absolute values,
 * with sense_high giving each stage's flag.
 */
using System;
using System.IO;

namespace BELVIFEN
{
  public partial class Module
  {
    public void norm(Link out_, Link in1, int width, int ln)
    {
      int n;
      int n2;
      int i;
      int shift;
      Module m = null;
      Link r1 = null;
      Link o1 = null;
      Wire t1 = null;
      Wire e1 = null;
      ModWire m1;
      ModWire m2;
      ModWire m3;
      Wire cond;
      Wire man_out;
      Wire exp_out;
      Wire w1;

      o1 = null;
      r1 = null;
      t1 = null;
      e1 = null;
      m3 = null;
      m2 = null;
      m1 = null;
      man_out = null;
      exp_out = null;
      w1 = null;

      // n is how many bits the mantissa's swidth exceeds width; with no excess the link is copied
      // unchanged.
      if (!((n = in1.man.swidth - width) > 0))
      {
        let(out_,in1);
      }
      else
      {
        // The stages are built in a child module: in1 enters as its in-link, and o1, a link of
        // this module, collects the final mantissa and exponent.
        m = new Module("_norm",this,_list,_eiviron,_errors,ln);
        r1 = m.make_inlink("in1",in1);
        o1 = new Link("out",this);
        t1 = m.simple(r1.man);
        e1 = r1.exp;

        o1.exp = new Wire(o1.name + "_exp",this);

        // Stages run from the largest shift down, with Uty.log2 counting bits: an excess of 5
        // gives stages with shifts 4, 2 and 1, up to 7 bits in all. Inside the loop n is reused as
        // width + shift - 1 and n2 is n + shift, so width 8 and shift 4 give 11 and 15; the loop
        // bound was fixed beforehand.
        for (i = Uty.log2(n) - 1;i >= 0;i--)
        {
          shift = (int)Uty.exp2(i);
          n = (int)(width + (int)Uty.exp2(i) - 1);
          n2 = n + shift;

          // With sd set, the flag joins an OR and an AND reduction of the same slice of t1 through
          // and_flag; otherwise it is an OR reduction alone.
          if (t1.sd)
          {
            m2 = m.mod_wire(t1,0,1 - n);
            m2.set_redor();
            m3 = m.mod_wire(t1,0,1 - n);
            m3.set_redand();

            cond = m.and_flag(String.Format("cond_{0}",i),m2,false,m3,true);

            m1 = m.mod_true(cond);
          }
          else
          {
            m1 = m.mod_wire(t1,0,-n);
            m1.set_redor();
          }

          // m3 is t1 bounded by n2 and moved by -shift, m2 is t1 bounded by n; the flag m1 chooses
          // between them.
          m3 = m.mod_wire(t1,n2 - t1.width,-shift);
          m2 = m.mod_wire(t1,n - t1.width,0);

          // Inner stages write to new wires man_i and exp_i; the last stage, i == 0, writes into
          // o1 directly.
          man_out = (i != 0) ?
             m.new_wire(String.Format("man_{0}",i)) : o1.man;
          m.mpx(man_out,m1,m3,m2);

          exp_out = (i != 0) ?
             m.new_wire(String.Format("exp_{0}",i)) : o1.exp;
          // The exponent is chosen between e1 + shift and e1 by a duplicate of m1, since m1
          // already feeds the mantissa multiplexer.
          w1 = m.@add("",m.mod_wire(e1),m.mod_wire((long)shift,true));
          m.mpx(exp_out,dup(m1),m.mod_wire(w1),m.mod_wire(e1));

          // Each stage's outputs become the next stage's inputs.
          if (i != 0)
          {
            t1 = man_out;
            e1 = exp_out;
          }
        }

        // A constant-zero exponent (width 0, bias 0) is dropped by setting it to null.
        if (o1.exp == null || ((o1.exp.width == 0) && (o1.exp.bias == 0)))
          o1.exp = null;

        // set_outlink connects o1 to out_ before finish closes the child module.
        m.set_outlink(out_,o1, _list);
        m.finish();
      }
    }

    /// <summary>
    /// Same staged scheme as norm, but built in this module and writing into out_.man and out_.exp;
    /// data inputs go through mod_s_wire, and the exponent multiplexer gets its own flag m4.
    /// </summary>
    public void normn(Link out_, Link in1, int width, int ln)
    {
      int n;
      int n2;
      int i;
      int shift;
      Wire t1 = null;
      Wire e1 = null;
      ModWire m1;
      ModWire m2;
      ModWire m3;
      ModWire m4;
      Wire cond;
      Wire man_out;
      Wire exp_out;
      Wire w1;

      t1 = null;
      e1 = null;
      m3 = null;
      m2 = null;
      m1 = null;
      man_out = null;
      exp_out = null;
      w1 = null;

      if (!((n = in1.man.swidth - width) > 0))
      {
        let(out_,in1);
      }
      else
      {
        t1 = simple(in1.man);
        e1 = in1.exp;

        out_.exp = new Wire(out_.name + "_exp",this);

        for (i = Uty.log2(n) - 1;i >= 0;i--)
        {
          shift = (int)Uty.exp2(i);
          n = (int)(width + (int)Uty.exp2(i) - 1);
          n2 = n + shift;

          // With sd set, the slice starts at -1 rather than 0, and the flag comes from mpx_flag
          // keyed on mod_sgn(t1), choosing between the AND and the OR reduction.
          if (t1.sd)
          {
            m2 = mod_wire(t1,-1,1 - n);
            m2.set_redor();
            m3 = mod_wire(t1,-1,1 - n);
            m3.set_redand();

            cond = mpx_flag(String.Format("cond_{0}",i),mod_sgn(t1),m3,true,m2,false);

            m1 = mod_true(cond);
            // m1 and m4 both wrap cond so each multiplexer gets a separate ModWire.
            m4 = mod_true(cond);
          }
          else
          {
            m1 = mod_wire(t1,0,-n);
            m1.set_redor();
            m4 = mod_wire(t1,0,-n);
            m4.set_redor();
          }

          m3 = mod_s_wire(t1,n2 - t1.width,-shift);
          m2 = mod_s_wire(t1,n - t1.width,0);

          man_out = (i != 0) ?
             new_wire(String.Format("man_{0}",i)) : out_.man;
          mpx(man_out,m1,m3,m2);

          exp_out = (i != 0) ?
             new_wire(String.Format("exp_{0}",i)) : out_.exp;
          w1 = @add("",mod_wire(e1),mod_wire((long)shift,true));
          mpx(exp_out,m4,mod_s_wire(w1),mod_s_wire(e1));

          if (i != 0)
          {
            t1 = man_out;
            e1 = exp_out;
          }
        }

        // A constant-zero exponent is dropped here too.
        if (out_.exp == null || ((out_.exp.width == 0) && (out_.exp.bias == 0)))
          out_.exp = null;
      }
    }

    /// <summary>
    /// Normalizes a product link by a coefficient of twice |in1|: each stage whose flag is set
    /// shifts the mantissa by its power of two and adds that power to the exponent. A certain in1
    /// leaves prod copied as is.
    /// </summary>
    public void norms(Link out_, Link prod, Wire in1, int width)
    {
      int i;
      long n1;
      long n2;
      Wire t1 = null;
      Wire e1 = null;
      ModWire m1 = null;
      ModWire m2 = null;
      ModWire m3 = null;
      Wire man_out;
      Wire exp_out;
      Wire ep_out;
      Wire w1 = null;
      Wire w2 = null;
      int n;
      long s1;
      long s2;
      ModWire m4;
      int n3;

      if (out_ == null)
      {
        _list.Add("*** error(norms): out is null");
      }
      else if (in1.certain)
      {
        let(out_,prod);
      }
      else
      {
        w1 = doubler("coef",abs(in1));
        w2 = prod.man;
        e1 = prod.exp;

        // out_.exp is created only when the caller supplied none.
        if (out_.exp == null)
          out_.exp = new_wire(out_.name + "_exp");

        // A constant coefficient needs no stages: the mantissa is shifted and the exponent raised
        // once by Uty.log2(bias); with log2 counting bits, bias 4 gives 3.
        if (w1.width == 0)
        {
          let(out_.man,mod_wire(prod.man,Uty.log2(w1.bias)));
          @add(out_.exp,mod_wire(prod.exp),mod_wire((long)Uty.log2(w1.bias)));
        }
        else
        {
          t1 = simple(w1);

          // The stage count is the bit count of t1's width: width 6 gives n = 2, 1, 0 with n1 = 4,
          // 2, 1. i stays t1.width - 1 for every stage and decides whether t1 is wide enough to
          // test against n1.
          n3 = Uty.log2(t1.width);

          for (i = t1.width - 1,n = (int)(n3 - 1);n >= 0;n--)
          {
            n1 = Uty.exp2(n);
            n2 = Uty.exp2(n + 1);

            // When t1 is too narrow for n1, m4 becomes the constant 0 and the flag is null.
            m4 = (i >= n1) ?
                    mod_s_wire(t1,0,-(int)n1) :
                    mod_s_wire(0,true);
           
            m1 = (i >= n1) ?
                    sense_high(t1,(int)n1) : null;

            // The next stage's coefficient is chosen by the flag, between t1 moved by -n1 and a
            // slice of t1 bounded by n2 and n1.
            w1 = mpx(String.Format("coef_{0}",n),m1,m4,
                    mod_s_wire(t1,(int)(n2 - t1.width - n1),0));

            man_out = (n != 0) ?
               new Wire("p_" + n,this) : out_.man;

            m2 = new ModWire(m1);

            // m3 is null when the mantissa is not wider than n1.
            m3 = (w2.width > n1) ?
                mod_s_wire(w2,0,-(int)n1) : null;

            mpx(man_out,ModWire.dup(m1),m3,mod_s_wire(w2));

            // The exponent is chosen between e1 + n1 and e1 by the same flag as the mantissa.
            ep_out = @add("epa_" + n,mod_wire(e1),mod_wire((long)n1));

            exp_out = (n != 0) ?
               new Wire("e_" + n,this) : out_.exp;

            mpx(exp_out,ModWire.dup(m1),mod_s_wire(ep_out),
                mod_s_wire(e1));

            // Mantissa, exponent and coefficient all carry into the next stage.
            w2 = man_out;
            e1 = exp_out;
            t1 = w1;
          }
        }

        if (out_.exp == null || ((out_.exp.width == 0) && (out_.exp.bias == 0)))
          out_.exp = null;

        // The mantissa range is then reset from width alone: Uty.sigmin/sigmax(width) when
        // prod.man has sd set, else 0 to Uty.unsmax(width), with prod's certain flag.
        s1 = prod.man.sd ? Uty.sigmin(width) : 0;
        s2 = prod.man.sd ? Uty.sigmax(width) : Uty.unsmax(width);
        out_.man.set_prop(prod.certain,s1,s2,0);
      }
    }

    public void norms(Link out_, Link prod, Wire in1, Wire in2, int width)
    {
      int i;
      long n1;
      long n2;
      Wire t1 = null;
      Wire e1 = null;
      ModWire m1 = null;
      ModWire m2 = null;
      ModWire m3 = null;
      Wire man_out;
      Wire exp_out;
      Wire ep_out;
      Wire w1 = null;
      Wire w2 = null;
      int n;
      long s1;
      long s2;
      ModWire m4;
      int n3;

      // Null inputs are handled first: both null is recorded in _errors, and one null falls back
      // to the single-wire form with the other, whose coefficient is doubled; out_ is checked only
      // after that.
      if (in1 == null && in2 == null)
      {
        _errors.Add(-1,"norms called w/o wires");
      }
      else if (in1 == null)
      {
        norms(out_,prod,in2,width);
      }
      else if (in2 == null)
      {
        norms(out_,prod,in1,width);
      }
      else if (out_ == null)
      {
        _list.Add("*** error(norms): out is null");
      }
      else if (in1.certain && in2.certain)
      {
        let(out_,prod);
      }
      else
      {
        // Both uncertain gives |in1| + |in2| with no doubling; when only one is uncertain, the
        // coefficient is the absolute value of the other, certain one.
        if ((!in1.certain) && (!in2.certain))
          w1 = @add("coef",mod_wire(abs(in1)),mod_wire(abs(in2)));
        else if (!in1.certain)
          w1 = abs(in2);
        else if (!in2.certain)
          w1 = abs(in1);

        // From here the stages and the range reset match the single-wire norms.
        w2 = prod.man;
        e1 = prod.exp;

        if (out_.exp == null)
          out_.exp = new_wire(out_.name + "_exp");

        if (w1.width == 0)
        {
          let(out_.man,mod_wire(prod.man,Uty.log2(w1.bias)));
          @add(out_.exp,mod_wire(prod.exp),mod_wire((long)Uty.log2(w1.bias)));
        }
        else
        {
          t1 = simple(w1);

          n3 = Uty.log2(t1.width);

          for (i = t1.width - 1,n = (int)(n3 - 1);n >= 0;n--)
          {
            n1 = Uty.exp2(n);
            n2 = Uty.exp2(n + 1);

            m4 = (i >= n1) ?
                    mod_s_wire(t1,0,-(int)n1) :
                    mod_s_wire(0,true);
           
            m1 = (i >= n1) ?
                    sense_high(t1,(int)n1) : null;

            w1 = mpx(String.Format("coef_{0}",n),m1,m4,
                    mod_s_wire(t1,(int)(n2 - t1.width - n1),0));

            man_out = (n != 0) ?
               new Wire("p_" + n,this) : out_.man;

            m2 = new ModWire(m1);

            m3 = (w2.width > n1) ?
                mod_s_wire(w2,0,-(int)n1) : null;

            mpx(man_out,ModWire.dup(m1),m3,mod_s_wire(w2));

            ep_out = @add("epa_" + n,mod_wire(e1),mod_wire((long)n1));

            exp_out = (n != 0) ?
               new Wire("e_" + n,this) : out_.exp;

            mpx(exp_out,ModWire.dup(m1),mod_s_wire(ep_out),
                mod_s_wire(e1));

            w2 = man_out;
            e1 = exp_out;
            t1 = w1;
          }
        }

        if (out_.exp == null || ((out_.exp.width == 0) && (out_.exp.bias == 0)))
          out_.exp = null;

        s1 = prod.man.sd ? Uty.sigmin(width) : 0;
        s2 = prod.man.sd ? Uty.sigmax(width) : Uty.unsmax(width);
        out_.man.set_prop(prod.certain,s1,s2,0);
      }
    }

    /// <summary>
    /// Normalizes a quotient link like norms, with a coefficient from num and den; there is no
    /// shortcut for two certain operands, and no range is set on the mantissa afterwards.
    /// </summary>
    public void normd(Link out_, Link q, Wire num, Wire den)
    {
      int i;
      long n1;
      long n2;
      Wire t1 = null;
      Wire e1 = null;
      ModWire m1 = null;
      ModWire m2 = null;
      ModWire m3 = null;
      Wire man_out;
      Wire exp_out;
      Wire ep_out;
      Wire w1 = null;
      Wire w2 = null;
      int n;
      ModWire m4;
      int n3;

      if (out_ == null)
      {
        _list.Add("*** error(normd): out is null");
      }
      else
      {
        // Only num uncertain gives |den|, only den uncertain gives |num|; any other mix, both
        // certain included, gives |num| + |den|.
        if ((!num.certain && den.certain))
          w1 = abs(den);
        else if (num.certain && !den.certain)
          w1 = abs(num);
        else
          w1 = @add("coef",mod_wire(abs(num)),mod_wire(abs(den)));

        w2 = q.man;
        e1 = q.exp;

        if (out_.exp == null)
          out_.exp = new_wire(out_.name + "_exp");

        if (w1.width == 0)
        {
          let(out_.man,mod_wire(q.man,Uty.log2(w1.bias)));
          @add(out_.exp,mod_wire(q.exp),mod_wire((long)Uty.log2(w1.bias)));
        }
        else
        {
          t1 = simple(w1);

          n3 = Uty.log2(t1.width);

          for (i = t1.width - 1,n = (int)(n3 - 1);n >= 0;n--)
          {
            n1 = Uty.exp2(n);
            n2 = Uty.exp2(n + 1);

            m4 = (i >= n1) ?
                    mod_s_wire(t1,0,-(int)n1) :
                    mod_s_wire(0,true);
           
            m1 = (i >= n1) ?
                    sense_high(t1,(int)n1) : null;

            w1 = mpx(String.Format("coef_{0}",n),m1,m4,
                    mod_s_wire(t1,(int)(n2 - t1.width - n1),0));

            man_out = (n != 0) ?
               new Wire("p_" + n,this) : out_.man;

            m2 = new ModWire(m1);

            m3 = (w2.width > n1) ?
                mod_s_wire(w2,0,-(int)n1) : null;

            mpx(man_out,ModWire.dup(m1),m3,mod_s_wire(w2));

            ep_out = @add("epb_" + n,mod_wire(e1),mod_wire((long)n1));

            exp_out = (n != 0) ?
               new Wire("e_" + n,this) : out_.exp;

            mpx(exp_out,ModWire.dup(m1),mod_s_wire(ep_out),
                mod_s_wire(e1));

            w2 = man_out;
            e1 = exp_out;
            t1 = w1;
          }
        }

        // A constant-zero exponent is dropped here too.
        if (out_.exp == null || ((out_.exp.width == 0) && (out_.exp.bias == 0)))
          out_.exp = null;
      }
    }

    /// <summary>
    /// Gives a stage flag for a shift by bit, or null when the wire is no wider than bit; callers
    /// pass that null on as the select. Without sd it is an OR reduction of mod_wire(w1,-bit); with
    /// sd, an OR and an AND reduction of mod_wire(w1,1-bit) are joined by and_flag into an unnamed
    /// wire.
    /// </summary>
    public ModWire sense_high(Wire wire, int bit)
    {
      Wire w1 = null;
      ModWire res;
      ModWire m1;
      ModWire m2;
      ModWire m1_;

      m2 = null;
      m1_ = null;

      w1 = simple(wire);

      if (w1.width <= bit)
      {
        res = null;
      }
      else if (!w1.sd)
      {
        m1 = mod_wire(w1,-bit);
        m1.set_redor();
        res = m1;
      }
      else
      {
        m2 = mod_wire(w1,(1 - bit));    
        m2.set_redor();
        m1_ = mod_wire(w1,(1 - bit));
        m1_.set_redand();

        w1 = and_flag("",m2,false,m1_,true);

        res = mod_wire(w1);
      }

      return res;
    }

    /// <summary>
    /// Writes a trace line to file and flushes it, then builds the same LET as the two-argument
    /// form.
    /// </summary>
    public Wire doubler(string name, Wire in1, StreamWriter file)
    {
      Wire out_ = null;
      ModWire modw = null;

      file.WriteLine("Wire^ doubler start");
      file.Flush();

      out_ = new_wire(name);
      modw = mod_wire(in1);
      modw.ex_right(1);
      mod_node(Node.LET,out_,modw);
      out_.minimum = (in1.minimum * 2);
      out_.maximum = (in1.maximum * 2);
      out_.bias = (in1.bias * 2);

      return out_;
    }

    /// <summary>
    /// Returns a new wire fed by a LET of in1 with ex_right(1) applied; minimum, maximum and bias
    /// are each doubled, so [3,5] with bias 1 becomes [6,10] with bias 2.
    /// </summary>
    public Wire doubler(string name, Wire in1)
    {
      Wire out_ = null;
      ModWire modw = null;

      out_ = new_wire(name);
      modw = mod_wire(in1);
      modw.ex_right(1);
      mod_node(Node.LET,out_,modw);
      out_.minimum = (in1.minimum * 2);
      out_.maximum = (in1.maximum * 2);
      out_.bias = (in1.bias * 2);

      return out_;
    }

    /// <summary>
    /// Like the traced named form, but fills the given out_.
    /// </summary>
    public void doubler(Wire out_, Wire in1, StreamWriter file)
    {
      ModWire modw = null;

      file.WriteLine("void doubler start");
      file.Flush();

      modw = mod_wire(in1);
      modw.ex_right(1);
      mod_node(Node.LET,out_,modw);
      out_.minimum = (in1.minimum * 2);
      out_.maximum = (in1.maximum * 2);
      out_.bias = (in1.bias * 2);
    }

    /// <summary>
    /// Fills the given out_ with the doubled in1, as the named form does, without tracing.
    /// </summary>
    public void doubler(Wire out_, Wire in1)
    {
      ModWire modw = null;

      modw = mod_wire(in1);
      modw.ex_right(1);
      mod_node(Node.LET,out_,modw);
      out_.minimum = (in1.minimum * 2);
      out_.maximum = (in1.maximum * 2);
      out_.bias = (in1.bias * 2);
    }
  }
}
