/*
 * Builds division logic for the module's number links, each a mantissa wire with an optional
 * exponent and optional nan, of and uf flag wires. div picks a path from what is known about the
 * operands. Constant operands are folded while the logic is built, and a constant divisor becomes
 * a shift or a multiply by a scaled reciprocal. Any other division goes through div_ps, which
 * normalizes both operands, runs the step-by-step division in div_ps_calc and shifts the quotient
 * back; mdiv_ps builds that same logic inside a child module. div_flags then derives the output
 * flags, and make_norm_adj narrows a wide result to a target width while adding the shift count to
 * the exponent.
 */
using System;
using Util = BELVIFEN.Uty;
namespace BELVIFEN {
   public partial class Module{
        /// <summary> Normalize and adjust.</summary>
        public void make_norm_adj(Link @out, Wire res, int out_width, Wire exp1, Wire exp2, bool use_diff, Wire sig_adj) {
            // Without an output link nothing is built: the error text goes to _list and no wires
            // are made.
            if(@out==null) {
                _list.Add(string.Format("*** error(make_norm_adj): out is null. res({0})",res));
            } else {
                Wire current = res;
                Wire exp_opts = null;
                // Normalization runs only when the result is wider than the target; otherwise the
                // result passes through unchanged.
                if(out_width<res.width) {
                    // Number of stages. Stage k trims the value by up to 2^k bits, and the largest
                    // stage runs first.
                    int max_shifts = Util.log2(res.width-out_width);
                    // Unsigned and signed results differ in how the upper slice is tested; the
                    // signed branch combines a reduction-OR and a reduction-AND of that slice.
                    if(!current.sd) {
                        for(int k = max_shifts-1; k>= 0; k--) {    
                            // Width kept after this stage. The last stage, k=0, gives stop =
                            // out_width, so current ends exactly out_width bits wide; for example,
                            // out_width 8 and k 2 give stop 11 and a shift step of 4.
                            int stop = (int)(out_width + Util.exp2(k,"make_norm",_list)- 1);	
                            int shftv = (int)Util.exp2(k,"make_norm:cnt",_list);
                            int endv = current.width - stop;
                            // nxt is unsigned with range 0..2^stop-1, so it holds exactly stop
                            // bits.
                            Wire nxt = new Wire(string.Format("wn_{0}",max_shifts-k),true,0, Util.exp2(stop,"make_norm:out",_list) - 1,0,this);
                            // sel is the reduction OR of a slice of current. mpx takes its first
                            // data input when the selector is set, so sel picks between the two
                            // windows msv and mev.
                            ModWire sel = mod_wire(current,0,-stop);
                            sel.set_redor();
                            ModWire msv = mod_s_wire(current,shftv-endv,-shftv);
                            ModWire mev = mod_s_wire(current,-endv,0);
                            mpx(nxt,sel,msv,mev);
                            // exp_nxt gathers the select bits of every stage, largest shift first,
                            // into a binary count used for the exponent.
                            Wire exp_nxt = new Wire( string.Format("dn_{0}",max_shifts-k),true,this);
                            if(exp_opts!=null) {
                                // The count's range is pinned to 0..2*prev+1, which is the range
                                // after one more bit is appended: 0..1 after the first stage, 0..3
                                // after the second and 0..7 after the third.
                                exp_nxt.set_prop(0,Util.mul_val(exp_opts.maximum,2,this)+1,0);
                                concat(exp_nxt,mod_wire(exp_opts),sel);
                                exp_nxt.set_prop(0,Util.mul_val(exp_opts.maximum,2,this)+1,0);
                            } else {
                                exp_nxt.set_prop(0,1,0);
                                let(exp_nxt, sel);
                                exp_nxt.set_prop(0,1,0);
                            }
                            // Each stage feeds the next, so after the loop exp_opts holds the full
                            // count.
                            current = nxt;
                            exp_opts = exp_nxt;
                        }
                    } else {
                        for(int k = max_shifts-1; k>= 0; k--) {	
                            int stop = (int) (out_width + Util.exp2(k,"make_norm:k",_list) - 1);	
                            int shftv =(int) Util.exp2(k,"make_norm:kcnt",_list);
                            int endv = current.width - stop;
                            // Signed counterpart of the unsigned range: -2^stop/2..2^stop/2-1,
                            // which is again stop bits.
                            Wire nxt = new Wire(string.Format("wn_{0}",max_shifts-k),true,-Util.exp2(stop,"make_norm:2",_list)/2,Util.exp2(stop,"make_norm:3",_list)/2-1,0,this);
                            ModWire sel = mod_wire(current,0,1-stop);
                            sel.set_redor();
                            ModWire sel2 = mod_wire(current,0,1-stop);
                            sel2.set_redand();
                            // flg combines the reduction-OR and the reduction-AND of the upper
                            // slice with the polarities as passed, and it drives both the window
                            // mux and this stage's count bit.
                            Wire flg = and_flag(string.Format("cn_{0}",max_shifts-k),sel,false,sel2,true);
                            ModWire msv = mod_s_wire(current,0,-shftv);
                            ModWire mev = mod_s_wire(current,-endv,0);
                            mpx(nxt,mod_wire(flg),msv,mev);
                            // The declared range 0..2^(stage number)-1 is overwritten by the
                            // set_prop calls below, as in the unsigned branch.
                            Wire exp_nxt = new Wire(string.Format("dn_{0}",max_shifts-k),true, 0,Util.exp2(max_shifts-k,"make_norm:6",_list)-1,0,this);
                            if(exp_opts!=null) {
                                exp_nxt.set_prop(0,Util.mul_val(exp_opts.maximum,2,this)+1,0);
                                concat(exp_nxt,mod_wire(exp_opts),mod_wire(flg));
                                exp_nxt.set_prop(0,Util.mul_val(exp_opts.maximum,2,this)+1,0);
                            } else {
                            exp_nxt.set_prop(0,1,0);
                            let(exp_nxt, mod_wire(flg));
                            exp_nxt.set_prop(0,1,0);
                            }
                            current = nxt;
                            exp_opts = exp_nxt;
                        }
                    }
                } else {
                    current = res;
                }
                // With sig_adj, the mantissa is current+1 when sig_adj's sign selects it and
                // current otherwise; without sig_adj, current is copied as is.
                if(sig_adj == null) {
                    let(@out.man,mod_wire(current));
                } else {
                    Wire tmp = new Wire("wp",this);
                    add(tmp,mod_wire(current),mod_wire(1,true));
                    mpx(@out.man,mod_sgn(sig_adj),mod_s_wire(tmp),mod_s_wire(current));
                }
                // An exponent is built only if an input exponent or the shift count is something
                // other than a zero-width wire with zero bias; otherwise @out.exp is set to null.
                if((exp1!=null && (exp1.width!=0 || exp1.bias!=0))|| (exp2!=null && (exp2.width!=0 || exp2.bias!=0)) || (exp_opts!=null && (exp_opts.width!=0 || exp_opts.bias!=0)))  {
                    if(@out.exp == null) {
                        @out.exp = new Wire("out_exp",this);
                    }
                    if(exp_opts!=null) {
                        Wire ts;
                        // use_diff picks exp1-exp2 over exp1+exp2, and the shift count is then
                        // added to that base.
                        if(use_diff) {
                            ts = sub("dif_exp",mod_wire(exp1),mod_wire(exp2));
                        } else {
                            ts = add("sum_exp", mod_wire(exp1),mod_wire(exp2));
                        }
                        // When the base exponent is signed and the count is not, the count's
                        // minimum is lowered to -1 so that its declared range also includes
                        // negative values before the add.
                        if(ts.sd && !exp_opts.sd) {
                            exp_opts.minimum=-1;
                        }
                        add(@out.exp,mod_wire(ts),mod_wire(exp_opts));
                    } else {
                        if(use_diff) {
                           sub(@out.exp,mod_wire(exp1),mod_wire(exp2));
                        } else {
                            add(@out.exp,mod_wire(exp1),mod_wire(exp2));
                        }
                    }
                } else {
                    @out.exp = null;
                }
            }
        }
        /// <summary> this set nan,of,uf flags</summary>
        public void div_flags(Link @out, Link in1, Link in2) {
            // zr flags a zero in1, the dividend, and divz flags a zero in2, the divisor.
            Wire zr = zero(in1);
            Wire divz = zero(in2);
            OrNodes nan_terms = new OrNodes();
            OrNodes of_terms = new OrNodes();
            OrNodes uf_terms = new OrNodes();
            // Only a certain in1 has its zero flag passed to Sub on all three term lists.
            if(in1.certain) {
                nan_terms.Sub(zr);
                of_terms.Sub(zr);
                uf_terms.Sub(zr);
            }
            // A NaN comes from a zero divisor, a NaN input, an of or uf flag on both inputs in any
            // combination, or both of and uf on one input.
            nan_terms.Add(divz);
            nan_terms.Add(in1.nan);
            nan_terms.Add(in2.nan);
            nan_terms.Add(in1.of,in2.of);
            nan_terms.Add(in1.of,in2.uf);
            nan_terms.Add(in1.uf,in2.of);
            nan_terms.Add(in1.uf,in2.uf);
            nan_terms.Add(in1.of,in1.uf);
            nan_terms.Add(in2.of,in2.uf);
            // Sign of the divisor mantissa; it decides whether a flagged dividend produces of or
            // uf.
            Wire sgn_flg = let("",mod_wire(sgn(in2.man)));
            // of is the dividend's uf paired with sgn_flg passed false, or its of paired with
            // sgn_flg passed true; uf takes the mirror pairs.
            of_terms.Add(in1.uf,sgn_flg,false);
            of_terms.Add(in1.of,sgn_flg,true);
            uf_terms.Add(in1.of,sgn_flg,false);
            uf_terms.Add(in1.uf,sgn_flg,true);
            // With nan_wire set, the NaN condition gets its own output; otherwise it is ORed into
            // both of and uf.
            if(_eiviron.nan_wire) {
                @out.nan = ors(@out.name +"_nan",nan_terms);
            } else {
                Wire nf = ors("",nan_terms);
                of_terms.Add(nf);
                uf_terms.Add(nf);
            } 
            @out.of = ors(@out.name+ "_of",of_terms);
            @out.uf = ors(@out.name+ "_uf",uf_terms);
            // Flags that end up as zero-width wires with zero bias are set to null rather than
            // kept.
            if(@out.nan!=null && @out.nan.width==0 && @out.nan.bias==0) {
                @out.nan = null;
            }
            if(@out.of!=null && @out.of.width==0 && @out.of.bias==0) {
                @out.of = null;
            }
            if(@out.uf!=null && @out.uf.width==0 && @out.uf.bias==0) {
                @out.uf = null;
            }
        }
        /// <summary>This version has val sent as well div by const in1</summary>
        public void div_flags(Link @out, Link val, Link in1, Link in2) {
            // Same flag logic as the three-argument overload; this overload also copies val's
            // mantissa and exponent into @out.
            Wire zr = zero(in1);
            Wire divz = zero(in2);
            ModWire mr = mod_wire(zr);
            // When in1 is certain, its zero flag selects the constant 0 through the mux; otherwise
            // val.man is copied directly.
            if(in1.certain) {
                mpx(@out.man, mr, mod_wire(0), mod_wire(val.man));
            } else {
                let(@out.man, mod_wire(val.man));
            }
            if(val.exp!=null) {
                @out.exp = new_wire(@out.name + "_exp");
                let(@out.exp, mod_wire(val.exp));
            }
            OrNodes nan_terms = new OrNodes();
            OrNodes of_terms = new OrNodes();
            OrNodes uf_terms = new OrNodes();
            if(in1.certain) {
                nan_terms.Sub(zr);
                of_terms.Sub(zr);
                uf_terms.Sub(zr);
            }
            nan_terms.Add(divz);
            nan_terms.Add(in1.nan);
            nan_terms.Add(in2.nan);
            nan_terms.Add(in1.of, in2.of);
            nan_terms.Add(in1.of, in2.uf);
            nan_terms.Add(in1.uf, in2.of);
            nan_terms.Add(in1.uf, in2.uf);
            nan_terms.Add(in1.of, in1.uf);
            nan_terms.Add(in2.of, in2.uf);
            // Here sgn_flg is a temporary flag wire that is assigned separately, where the other
            // overload creates it through let.
            Wire sgn_flg = tmp_flag();
            let(sgn_flg, mod_wire(sgn(in2.man)));
            of_terms.Add(in1.uf, sgn_flg, false);
            of_terms.Add(in1.of, sgn_flg, true);
            uf_terms.Add(in1.of, sgn_flg, false);
            uf_terms.Add(in1.uf, sgn_flg, true);
            if(_eiviron.nan_wire) {
                @out.nan = ors(@out.name +"_nan",nan_terms);
            } else {
                Wire nf = ors("",nan_terms);
                of_terms.Add(nf);
                uf_terms.Add(nf);
            } 
            @out.of = ors(@out.name + "_of", of_terms);
            @out.uf = ors(@out.name + "_uf" , uf_terms);
            if(@out.nan!=null && @out.nan.width==0 && @out.nan.bias==0) {
                @out.nan = null;
            }
            if(@out.of!=null && @out.of.width==0 && @out.of.bias==0) {
                @out.of = null;
            }
            if(@out.uf!=null && @out.uf.width==0 && @out.uf.bias==0) {
                @out.uf = null;
            }
        }
        /// <summary>relative to in1 which can be null, inv uses opposite sgn of exp for in1</summary>
        public void make_shiftin_sgn(Wire @out, Wire in1, Wire in2, bool inv, bool sd) {
            if(@out==null) {
                _list.Add("*** error(make_shiftin_sgn): out is null");
            } else {
               // @out becomes in1 with the msb of in2 appended, inverted when inv is set. The
               // range grows to 2*max+1: for example, an in1 maximum of 3 gives 7, and the minimum
               // is -8 when sd is set.
               if(in1!=null) {
                    @out.maximum = Uty.mul_val(in1.maximum,2,this)+1;
                   if(sd) {
                        @out.minimum = Uty.mul_val(in1.maximum+1,-2,this);
                    } else {
                        @out.minimum = 0;
                    }
                    @out.bias = 0;
                    ModWire v1 = mod_wire(in1,0,0);
                    ModWire s2 = in2.msb();
                    if(inv) {
                        s2.invert_not();
                    }
                    mod_node(Node.CONCAT,@out,v1,s2);
                } else {
                    // Without in1 the output is only the one-bit flag, with range 0..1, or -1..0
                    // when sd is set.
                    @out.maximum = sd ? 0: 1;
                    @out.minimum = sd ? -1: 0;
                    @out.bias = 0;
                    let_flag(@out,in2.msb(),inv);
                }
            }
        }
        /// <summary>or sgn signals</summary>
        public void make_or_sgn(Wire @out, Wire in1, Wire in2) {
            // The output is the OR of the two sign bits.
            or_flag(@out,mod_sgn(in1),false,mod_sgn(in2),false);
        }
        /// <summary> output: num/den, uses something like a long division algo</summary>
        public void div(Link @out, Link res, Link num, Link den) {
            // qq holds the quotient until div_flags copies it into @out.
            Link qq = new Link("out_nf", this);
            bool const_nan = false;
            bool num_nan = false;
            // Folding while the logic is built needs both operands certain and a remainder link.
            if(res!=null && num.certain && den.certain) {
                // Zero divisor: a nonzero constant dividend gives a constant NaN, 0/0 gives
                // mantissa 0, and any other dividend sets num_nan.
                if(den.man.width==0 && den.man.bias==0) {
                    if(num.man.width==0 && num.man.bias!=0) {
                        const_nan = true;
                    } else if(num.man.width==0 && num.man.bias==0) {
                          @out.man.set_prop(true,0,0,0);
                    } else {
                        @out.man.set_prop(true,0,0,0);
                        num_nan = true;
                    }
                } else if(num.man.width==0 &&den.man.width==0) {
                    qq.exp = sub(qq.name+"_exp",mod_wire(num.exp),mod_wire(den.exp));
                    qq.man.set_prop(true,0,0,(int)(num.man.bias/den.man.bias));
                    res.man.set_prop(true,0,0,(num.man.bias%den.man.bias));
                    if(res.man.bias<0) {
                        if(den.man.bias>=0) {
                            res.man.bias += den.man.bias;
                            qq.man.bias -=1;
                        } else {
                            res.man.bias -= den.man.bias;
                            qq.man.bias +=1;
                        }
                    }
                }  else {
                    // A constant divisor that is a power of two, of either sign, becomes a shift
                    // by pw2, negated for a negative divisor. The low bits of the dividend form
                    // the remainder.
                    if(den.man.width==0 && 
                        Util.is_pow2((den.man.bias<0)?-den.man.bias:den.man.bias)) {
                        qq.exp = sub(qq.name+"_exp",mod_wire(num.exp),mod_wire(den.exp));
                        int pw2 = Util.log2((den.man.bias<0)?-den.man.bias:den.man.bias)-1;
                        if(den.man.bias>0) {
                            let(qq.man,mod_wire(num.man,-pw2));
                        } else {
                            let_neg(qq.man,mod_wire(num.man,-pw2));
                        }
                        let(res.man,mod_wire(num.man,pw2-num.man.width,0));
                    } else {
                        // Any other pair of certain operands goes to div_cc.
                        div_cc(qq,res,num,den);
                    }
                }
                // The remainder keeps the dividend's exponent.
                if(num.exp!=null) {
                    res.exp = new_wire(res.name +"_exp");
                    let(res.exp,mod_wire(num.exp));
                }
            } else if(den.man.width==0) {
                // Zero constant divisor: a certain dividend gives 0 when it is a zero constant and
                // a NaN flag otherwise, and an uncertain dividend gives a constant NaN.
                if(den.man.bias==0) {
                    if(num.certain) {
                        if(num.man!=null && num.man.width==0 && num.man.bias==0) {
                            @out.man.set_prop(true,0,0,0);
                        } else {
                            num_nan = true;
                        }
                    } else {
                        const_nan = true;
                    }
                } else {
                    Wire nm_x = simple(num.man);
                    Wire dm_x = simple(den.man);
                    // A certain operand counts its guaranteed bits, and an uncertain one the width
                    // of its simplified wire. out_n is the bit count of the uncertain side when
                    // only one side is certain, the larger count when both are certain and the
                    // smaller when neither is, plus one.
                    int nn = (num.certain)?num.guaranteed_bits:nm_x.awidth;
                    int dn = (den.certain)?den.guaranteed_bits:dm_x.awidth;
                    int out_n;
                    if(num.certain && !den.certain) {
                        out_n = dn+1;
                    } else if(!num.certain && den.certain) {
                        out_n = nn + 1;
                    } else if(num.certain) {
                        out_n = ((nn>dn)?nn:dn)+1;
                    } else {
                        out_n = ((nn<dn)?nn:dn)+1;
                    }
                    // Constant dividend: the ratio of magnitudes is scaled by 2^exp_md to an
                    // integer of about out_n bits and given a sign from mt, and exp_md is
                    // subtracted from the exponent.
                    if(num.man.width==0) {
                        // mt is true when exactly one of the two constants is negative.
                        bool mt = ((num.man.bias<0)?1:0) != ((den.man.bias<0)?1:0);
                        double fr = ((double)((num.man.bias<0)?-num.man.bias:
                            num.man.bias))/((den.man.bias<0)? -den.man.bias:
                            den.man.bias);
                        double fr2 = (fr<0)?-fr:fr;
                        int exp_md = out_n -  Uty.flog2(fr2) - 1;
                        long nv2 = (long)(fr * Util.fexp2(exp_md)); 
                        qq.man.set_prop(false,0,0, (mt) ?
                             -nv2 : nv2);
                        qq.exp = new_wire(qq.name + "_exp");
                        if(num.exp!=null || den.exp!=null) {
                            sub(qq.exp, mod_wire(num.exp),
                                mod_wire(den.exp));
                        }
                        qq.exp.bias -= exp_md;
                        if(qq.exp!=null && qq.exp.width==0 && qq.exp.bias==0) {
                            qq.exp =  null;
                        }
                    } else {
                        // Variable dividend: the division becomes a multiply by il =
                        // ceil(2^ps/|den|), and ps is subtracted from the exponent. For example,
                        // ps 9 and den 3 give il = ceil(512/3) = 171.
                        bool md = (den.man.bias<0)? true: false;
                        double nv = 1.0/ ((den.man.bias<0)? -den.man.bias:
                            den.man.bias);
                        int ps = Uty.flog2((den.man.bias<0)? -den.man.bias : 
                            den.man.bias) + out_n;
                        double fv = nv * Util.exp2(ps);
                        long il = (long) Math.Ceiling(fv);
                        int mvv = -1;
                        Link nf = new Link("qq1",this);
                        Link nf2 = new Link("qq2",this);
                        Link nf3 = new Link("qq3",this);
                        nf.exp = new_wire("qq1_exp");
                        if(num.exp!=null || den.exp!=null) {
                            sub(nf.exp, mod_wire(num.exp),
                                mod_wire(den.exp));
                        }
                        nf.exp.bias -= ps;
                        mulc(nf.man,num.man,il,false,false,mvv);
                        // With trans_max set or both operands certain, the product is cut down to
                        // out_n bits, plus a sign bit when signed, and normalized; a negative
                        // divisor negates the result.
                        if(_eiviron.trans_max || (num.certain && den.certain)){
                            int er = ((nf.man.sd)? 1 : 0);
                            // irs is the number of low bits that reduce drops.
                            int irs = nf.man.width-out_n-er;
                            reduce(nf2,nf,irs);
                            if(md) {
                                if(nf2.man.width>1) {
                                    norm_us(nf3,nf2,"qq_");
                                    let_neg(qq,nf3);
                                } else {
                                    let_neg(qq,nf2);
                                 }
                            } else {
                                if(nf2.man.width>1) {
                                    norm_us(qq,nf2,"qq_");
                                } else {
                                    let(qq,nf2);
                                }
                            }
                        } else {
                            // Otherwise the shift comes from a wire built from the dividend, from
                            // (il-1)/2, or from their sum, depending on which operands are
                            // uncertain; shift_out applies it.
                            Wire shft = new_wire("e_bits");
                            if(!num.certain && !den.certain) {
                                add(shft,mod_wire(num.man,-1),
                                    mod_wire((il-1)/2));
                            } else if(!num.certain) {
                                let(shft,mod_wire((il-1)/2));
                            } else if(!den.certain) {
                                let(shft,mod_wire(num.man,-1));
                            }
                            if(md) {
                                shift_out(nf2,nf,simple(shft),"s");
                                let_neg(qq,nf2);
                            } else {
                                shift_out(qq,nf,simple(shft),"s");
                            }  
                            // Declared range of the quotient: out_n+1 signed bits when signed, or
                            // out_n unsigned bits.
                            if(qq.man.sd) {
                                qq.man.minimum = Uty.sigmin(out_n+1);
                                qq.man.maximum = Uty.sigmax(out_n+1);
                            } else {
                                qq.man.minimum = 0;
                                qq.man.maximum = Uty.unsmax(out_n);
                            }
                        }
                    }
                }
            } else {
                // make a long division divider PS not certain ...
                div_ps(qq,null,num,den);
            }
            // make of and uf
            if(const_nan) {
                // const_nan gives a constant NaN wire, and num_nan ties NaN to mod_true of the
                // dividend mantissa; otherwise div_flags copies qq into @out and builds all the
                // flags.
                @out.nan = new_wire(@out.name+"_nan",true,0,0,1);
            } else if(num_nan) {
                @out.nan = let(@out.name +"_nan",mod_true(num.man));
            } else {
                div_flags(@out,qq,num,den);
            }
            // A remainder folded at build time shares the output's NaN flag.
            if(res!=null && num.certain && den.certain && @out.nan!=null) {
                res.nan = new_wire(res.name +"_nan",true,0,1,0);
                let(res.nan,mod_wire(@out.nan));
            }
        }
        /// <summary>Long division method, name of this is out.name</summary>
        public void div_ps(Link @out, Link res, Link num, Link den) {
            // Precision follows the same rule as in div: guaranteed bits for certain operands and
            // wire width for the others, while qn_i and qn_e leave out the sign bit.
            Link q = simple(num);
            Link e = simple(den);
            int num_n = (num.certain)?num.guaranteed_bits:q.man.width;
            int den_n = (den.certain)?den.guaranteed_bits: e.man.width;
            int qn_i = num_n -((q.man.sd)? 1 :0);
            int qn_e = den_n -((e.man.sd)? 1 :0);
            Wire n_cnt, d_cnt;
            int q_extn;
            // n_cnt is null when only the dividend is certain, and d_cnt is null when only the
            // divisor is certain. q_extn follows the same side-choosing rule as out_n in div.
            if(num.certain && !den.certain) {
                n_cnt = null;
                d_cnt = new_wire("d_cnt",true,0,0,qn_e);
                q_extn = qn_e + 1;
            } else if(!num.certain && den.certain) {
                n_cnt = new_wire("n_cnt",true,0,0,qn_i);
                d_cnt = null;
                q_extn = qn_i + 1;
            } else {
                n_cnt = new_wire("n_cnt",true,0,0,qn_i);
                d_cnt = new_wire("d_cnt",true,0,0,qn_e);
                if(num.certain) {
                    q_extn = ((qn_i>qn_e)?qn_i:qn_e)+1;
                } else {
                    q_extn = ((qn_i<qn_e)?qn_i:qn_e)+1;
                }
            }
            Link n_num;
            Wire q_diff;
            // An operand wider than one bit is normalized by norm_us, which returns the applied
            // shift; a one-bit operand is used as is, and its count wire stands in for the shift.
            if(q.man.width>1) {
                n_num = new Link("n_num",this);
                q_diff = norm_us(n_num,q,n_cnt,"n_");
            } else {
                n_num = q;
                q_diff = n_cnt;       
            }
            Link n_den;
            Wire e_diff;
            if(e.man.width>1) {
                n_den = new Link("n_den",this);
                e_diff = norm_us(n_den,e,d_cnt,"d_e");
            } else {
                n_den = e;
                e_diff = d_cnt;
            }
            Link d = new Link("q",this);
            // Computes q_extn quotient bits from the normalized operands.
            div_ps_calc(d,res,n_num,n_den,q_extn,"");
            Wire shft;
            // The shift applied back to the quotient follows the q_extn choice: one side's shift,
            // the larger one through sel_max when both operands are certain, or the smaller one
            // through sel_min when neither is.
            if(num.certain && !den.certain) {
                shft = e_diff;
            } else if(!num.certain && den.certain) {
                shft = q_diff;
            } else if(num.certain && den.certain) {
                shft = sel_max("q_sft",q_diff,e_diff);
            } else {
                shft = sel_min("q_sft",q_diff,e_diff);
            }
                // With trans_max set or both operands certain, the quotient is copied without a
                // shift.
                if(_eiviron.trans_max || (num.certain && den.certain)) {
                    let(@out,d); 
                } else {
                    reduce(@out,d,shft,"qr");
                }
            // Only the flags that div_ps_calc produced are copied, under @out's name.
            if(d.of!=null) {
                @out.of = let(@out.name + "_of",mod_wire(d.of));
            }
            if(d.uf!=null) {
                @out.uf = let(@out.name + "_uf",mod_wire(d.uf));
            }
            if(d.nan!=null) {
                @out.nan = let(@out.name + "_nan",mod_wire(d.nan));
            }
        }
       /// <summary>div module.</summary>
       public void mdiv_ps(Link @out, Link res, Link num, Link den) {
            // Same logic as div_ps, built inside the child module "_div", whose input ports are
            // made from num and den; every wire below belongs to m.
            Module m = new Module("_div",this,_list,_eiviron,_errors,ln);
            Link num1 = m.make_inlink("num",num);
            Link den1 = m.make_inlink("den",den);
            Link out1 = new Link("out", m );
            // The remainder port exists only when the caller passed a res link.
            Link res1 = (res!=null)? new Link("res",m) : null;
            Link n = m.simple(num1);
            Link e = m.simple(den1);
            int num_n = (num1.certain)?num1.guaranteed_bits: n.man.width;
            int den_n = (den1.certain)?den1.guaranteed_bits: e.man.width;
            int qn_i = num_n -((n.man.sd)? 1 :0);
            int qn_e = den_n -((e.man.sd)? 1 :0);
            Wire n_cnt, d_cnt;
            int q_extn;
            if(num1.certain && !den1.certain) {
                n_cnt = null;
                d_cnt = m.new_wire("d_cnt",true,0,0,qn_e);
                q_extn = qn_e + 1;
            } else if(!num1.certain && den1.certain) {
                n_cnt = m.new_wire("n_cnt",true,0,0,qn_i);
                d_cnt = null;
                q_extn = qn_i + 1;
            } else {
                n_cnt = m.new_wire("n_cnt",true,0,0,qn_i);
                d_cnt = m.new_wire("d_cnt",true,0,0,qn_e);
                if(num1.certain) {
                    q_extn = ((qn_i>qn_e)?qn_i:qn_e)+1;
                } else {
                    q_extn = ((qn_i<qn_e)?qn_i:qn_e)+1;
                }
            }
            Link n_num;
            Wire q_diff;
            if(n.man.width>1) {
                n_num = new Link("n_num",m);
                q_diff = m.norm_us(n_num,n,n_cnt,"n_");
            } else {
                n_num = n;
                q_diff = n_cnt;       
            }
            Link n_den;
            Wire e_diff;
            if(e.man.width>1) {
                n_den = new Link("n_den",m);
                e_diff = m.norm_us(n_den,e,d_cnt,"d_e");
            } else {
                n_den = e;
                e_diff = d_cnt;
            }
            Link d = new Link("q",m);
            m.div_ps_calc(d,res1,n_num,n_den,q_extn,"");
            Wire shft;
            if(num1.certain && !den1.certain) {
                shft = e_diff;
            } else if(!num1.certain && den1.certain) {
                shft = q_diff;
            } else if(num1.certain && den1.certain) {
                shft = m.sel_max("q_sft",q_diff,e_diff);
            } else {
                shft = m.sel_min("q_sft",q_diff,e_diff);
            }
            if(_eiviron.trans_max || (num1.certain && den1.certain)) {
                m.let(out1,d); 
            } else {
                m.reduce(out1,d,shft,"qr");
            }
            if(d.of!=null) {
                out1.of = m.let(out1.name + "_of",m.mod_wire(d.of));
            }
            if(d.uf!=null) {
                out1.uf = m.let(out1.name + "_uf",m.mod_wire(d.uf));
            }
            if(d.nan!=null) {
                out1.nan = m.let(out1.name + "_nan",m.mod_wire(d.nan));
            }
            // Ports are bound back to the caller's links once the logic is complete, and finish is
            // called last.
            m.set_outlink(@out,out1,_list);
            if (res1 != null) {
                m.set_outlink(res,res1,_list);
            }
            m.finish();
        }
        /// <summary>Long division steps, res is the remainder of the numerator</summary>
        public void div_ps_calc(Link @out, Link res, Link num_b, Link den_b, int q_ewidth, string name) {
            // Non-restoring division: each step adds the divisor when the signs of the partial
            // remainder and the divisor differ and subtracts it otherwise, and each quotient bit
            // is the XOR of those two signs.
            Wire q = simple(num_b.man);
            Wire d = simple(den_b.man);
            int lngth_q = q.width - ((q.sd)? 1 : 0);
            int lngth_d = d.width - ((d.sd)? 1 : 0);
            // Operands are aligned to lmx magnitude bits, with curradj shifting the dividend and
            // curmove the divisor, and leftover is later added to the exponents. For example, 8
            // and 6 bits give lmx 8, curradj 0, curmove 2 and leftover 2.
            int lmx = (lngth_q>lngth_d)? lngth_q : lngth_d;
            bool bth_not_sd = ((q.certain && d.certain));
            int curradj = lmx-lngth_q;
            int curmove = lmx-lngth_d;
            int leftover = (curmove-curradj);
            Wire kd = exor_flag(name + "c_0",mod_sgn(q),false,mod_sgn(d),false);
            Wire n_nxt;
            // With a signed operand, the first quotient bit is kd itself, with range -1..0; two
            // unsigned operands start with no quotient bits.
            if(q.sd || d.sd) {
                n_nxt = let(name + "q_0",mod_wire(kd));
                n_nxt.set_prop(bth_not_sd,-1,0,0);
            } else {
                n_nxt = null;
            }
            // dif holds the sum and sum holds the difference, and the mux picks dif, the add, when
            // kd is set.
            Wire dif = add(name +"sum_0",mod_wire(q,curradj),mod_wire(d,curmove));
            Wire sum = sub(name+ "dif_0",mod_wire(q,curradj),mod_wire(d,curmove));
            Wire num = mpx(name + "num_0",mod_wire(kd),mod_wire(dif),mod_wire(sum));
            for(int i=1;i<q_ewidth;i++) {
                Wire nres_b = new_wire(name + "q_" + i);
                // The next quotient bit compares the current remainder's sign with the divisor's
                // and is appended to the bits so far.
                Wire ncr_b = exor_flag(name + "c_"+i,mod_sgn(num),false,mod_sgn(d),false);
                concat_flag(nres_b,mod_wire(n_nxt),ncr_b,true);
                // While the divisor is still shifted, each step lowers its shift by one; once the
                // shift reaches zero, curradj becomes 1 and the remainder shifts left one bit per
                // step instead.
                if(curmove>0) {
                    curmove -=1;
                    lngth_q -=1;
                } else {
                    curradj=1;
                }
                Wire num_nxt = new_wire(name + "num_" + i);
                Wire dif_b = add(name+ "sum_"+i,mod_wire(num,curradj),mod_wire(d,curmove));
                Wire sum_b = sub(name+ "dif_"+i,mod_wire(num,curradj),mod_wire(d,curmove));
                mpx(num_nxt,mod_wire(ncr_b),mod_wire(dif_b),mod_wire(sum_b));
                // The remainder range is pinned to -2^lmx..2^lmx-1, so it does not widen from step
                // to step.
                num_nxt.maximum = Util.exp2(lmx)-1;
                num_nxt.minimum = -Util.exp2(lmx);
                n_nxt = nres_b;
                num = num_nxt;
            }
            // A signed divisor gets one more quotient bit, then sgn(d) is added as a correction;
            // for an unsigned divisor the last bit comes from the remainder's sign.
            if(d.sd) {
               Wire rb2 = exor_flag(name + "c_" + q_ewidth,mod_sgn(num),false,mod_sgn(d),false);
               Wire nres_c = new_wire(name + "q_"+ q_ewidth);
               concat_flag(nres_c,mod_wire(n_nxt),rb2,true);
               add(@out.man,mod_wire(nres_c),mod_sgn(d));
               @out.man.maximum = nres_c.maximum;
            } else {
                concat_flag(@out.man,mod_wire(n_nxt),sgn(num),true);
            }
            // A negative final remainder is restored by adding the divisor back; for a signed
            // divisor, the divisor's sign picks between adding and subtracting.
            if(res!=null) {
                Wire sum_r = add(name + "sum_r",mod_wire(num),mod_wire(d));
                if(d.sd) {
                    Wire dif_r =  sub(name + "dif_r",mod_wire(num),mod_wire(d));
                    Wire adj = mpx(name + "adj",mod_sgn(d),mod_wire(dif_r),mod_wire(sum_r));
                    mpx(res.man,mod_sgn(num),mod_wire(adj),mod_wire(num));
                } else {
                    mpx(res.man,mod_sgn(num),mod_wire(sum_r),mod_wire(num));
                }
                res.exp = new_wire(res.name +"_exp");
                let(res.exp,mod_wire(num_b.exp));
                // Both exponents shift by leftover-q_ewidth+1; for example, leftover 2 and
                // q_ewidth 9 give -6. Exponents that end up as zero-width wires with zero bias are
                // set to null.
                res.exp.bias += ((leftover-q_ewidth+1));
                if(res.exp!=null && res.exp.width==0 && res.exp.bias==0) {
                    res.exp =  null;
                }
            }
            @out.exp = new_wire(@out.name +"_exp");
            sub(@out.exp,mod_wire(num_b.exp),mod_wire(den_b.exp));
            @out.exp.bias +=(leftover-q_ewidth+1);
            if(@out.exp!=null && @out.exp.width==0 && @out.exp.bias==0) {
                   @out.exp =  null;
            }
        }
    }
}
