/*
 * Builds wire netlists for a Module: port wiring, temporary wires, addition, subtraction and
 * comparison of links with mantissa and exponent parts, and shift stages. Port methods pair an
 * external wire with a local one and register the pair on both wires and in the module's port
 * lists. The arithmetic methods first combine the inputs' of, uf and nan flag wires, then align
 * the mantissas by exponent. When exponents are wires they use shift helpers; when exponents are
 * constant they use a pre_exp and ranges derived with ex_val. They finish with an add, sub or
 * compare node. Shift stages use one count bit to select between a shifted and an unshifted input,
 * and the loop variants chain one stage per count bit.
 */
namespace BELVIFEN {
public partial class Module {
    // wire
    public Wire make_inport(Wire external, string name) {
	WirePair p = null;
	    // The true flag marks the pair as an input port; the WirePair constructor receives the
	    // external wire and the name, and only the pair's local side is handed back.
	    p = new WirePair(this, true, external, name);
	return p.local;
    }
    public Wire make_outport(Wire external, string name) {
	WirePair p = null;
	    // Same as make_inport but with the false flag for an output port; the caller works with
	    // the returned local wire.
	    p = new WirePair(this, false, external, name);
	return p.local;
    }
    public void add_inport(Wire external, Wire local) {
	WirePair p = null;
	    p = new WirePair(true);
	    // The local wire copies the external one before linking, so it starts with the external
	    // wire's properties; the pair is then listed among the external wire's outports and set as
	    // the local wire's single inport.
	    local.copy(external);
	    p.external = external;
	    p.external.outports.Add(p);
	    p.local = local;
	    p.local.inport = p;
	    inports.Add(p);
    }
    public void add_outport(Wire external, Wire local) {
	WirePair p = null;
	    p = new WirePair(false);
	    // Mirror of add_inport: here the external wire copies the local one, the pair joins the
	    // local wire's outports, and the external wire's inport points back at the pair.
	    external.copy(local);
	    p.local = local;
	    p.local.outports.Add(p);
	    p.external = external;
	    p.external.inport = p;
	    outports.Add(p);
    }
    // wire
    // tmp
    public Link tmp_link() {
	Link l = null;
	    // Every temporary draws its name from the shared _tmp_idx counter, which is
	    // post-incremented, so successive tmp_link, tmp_wire and tmp_flag calls on this module get
	    // distinct tmpN names.
	    l = new Link(string.Format("tmp{0}", _tmp_idx++), this);
	    // The tmp mark goes on the link's mantissa wire rather than on the link itself.
	    l.man.is_tmp = true;
	return l;
    }
    public Wire tmp_wire(bool certain, long minimum, long maximum, long bias) {
	Wire w = null;
	    w = new Wire(string.Format("tmp{0}", _tmp_idx++), this);
	    w.is_tmp = true;
	    // set_prop fixes certainty, the minimum..maximum range and the bias; the overload below
	    // leaves these as the Wire constructor sets them.
	    w.set_prop(certain, minimum, maximum, bias);
	return w;
    }
    public Wire tmp_wire() {
	Wire w = null;
	    w = new Wire(string.Format("tmp{0}", _tmp_idx++), this);
	    w.is_tmp = true;
	return w;
    }
    public Wire tmp_flag(bool value) {
	Wire w = null;
	    // Constant flag: certain, range 0..0, with the value carried in the bias as 1 or 0.
	    w = new Wire(string.Format("tmp{0}", _tmp_idx++), true, 0, 0,
			 value ? 1 : 0, this);
	    w.is_tmp = true;
	return w;
    }
    public Wire tmp_flag() {
	Wire w = null;
	    // Variable flag: certain, with range 0..1 and zero bias.
	    w = new Wire(string.Format("tmp{0}", _tmp_idx++), true, 0, 1, 0, this);
	    w.is_tmp = true;
	return w;
    }
    // tmp
    // contour
    public void add_in_module(Link @out, Link in1, Link in2) {
	OrNodes l = null;
	Wire adj1 = null, adj2 = null, width_adj = null;

	adj1 = null; adj2 = null;
	width_adj = null;

	// Overflow and underflow propagate by OR: the sum can overflow if either input can, and out.of
	// is created only when at least one input has an of wire.
	if(in1.of != null || in2.of != null) {
	    @out.of = new Wire(@out.name+"_of", this);
	    or(@out.of, in1.of, in2.of);
	}
	if(in1.uf != null || in2.uf != null) {
	    @out.uf = new Wire(@out.name+"_uf", this);
	    or(@out.uf, in1.uf, in2.uf);
	}
	// A NaN wire is built only when enabled and either an input has a NaN wire or overflow and
	// underflow flags both appear among the inputs. The pairs given to the OrNodes are the
	// opposite-direction combinations, such as in1 overflowing while in2 underflows, plus each
	// input carrying both flags.
	if(_eiviron.nan_wire) {
	    if(((in1.of != null || in2.of != null) &&
		(in1.uf != null || in2.uf != null)) ||
	       in1.nan != null || in2.nan != null) {
		l = new OrNodes();
		l.Add(in1.nan);
		l.Add(in2.nan);
		l.Add(in1.of, in2.uf);
		l.Add(in1.uf, in2.of);
		l.Add(in1.of, in1.uf);
		l.Add(in2.uf, in2.of);
		@out.nan = ors(@out.name+"_nan", l);
	    }
	}
	// Alignment depends on the certainty of the two inputs. Both certain: the shl_gt helpers align
	// the mantissas and the first also drives out.exp. Both uncertain: the shr_lt helpers do the
	// same. Mixed: the exponent difference dexp drives a full shift of the certain input only, and
	// out.exp takes the uncertain input's exponent.
	adj1 = new Wire("adj1", this);
	adj2 = new Wire("adj2", this);
	if(@out.exp == null)
	    @out.exp = new Wire(@out.name+"_exp", this);
	if(in1.certain && in2.certain) {
	    shl_gt(adj1, @out.exp, in1.man, in1.exp, in2.exp, "_1");
	    shl_gt(adj2, in2.man, in2.exp, in1.exp, "_2");
	    // An exponent wire left with zero width and zero bias is dropped, matching add_smpl, which
	    // reads a null exponent as 0.
	    if (@out.exp == null || (@out.exp.width == 0 && @out.exp.bias == 0))
		@out.exp = null;
	    @out.certain = true;

	} else if(!in1.certain && !in2.certain) {
	    shr_lt(adj1, @out.exp, in1.man, in1.exp, in2.exp, "_1");
	    shr_lt(adj2, in2.man, in2.exp, in1.exp, "_2");
	    if (@out.exp == null || (@out.exp.width == 0 && @out.exp.bias == 0))
		@out.exp = null;
	    @out.certain = false;

	} else if (in1.certain && !in2.certain) {
	    // dexp = in1.exp - in2.exp; in1's mantissa goes through shl_all by that amount while in2's
	    // is used unchanged.
	    width_adj = sub("dexp", mod_wire(in1.exp), mod_wire(in2.exp));
	    shl_all(adj1, in1.man, width_adj, "w");
	    adj2 = in2.man;
	    let(@out.exp, mod_wire(in2.exp));
	    @out.certain = false;

	} else if (!in1.certain && in2.certain) {
	    width_adj = sub("dexp", mod_wire(in1.exp), mod_wire(in2.exp));
	    adj1 = in1.man;
	    shr_all(adj2, in2.man, width_adj, "w");
	    let(@out.exp, mod_wire(in1.exp));
	    @out.certain = false;
	}
	// adj1 and adj2 are fresh wires only in the two symmetric branches; in the mixed branches one
	// of them is the input mantissa itself.
	add(@out.man, mod_wire(adj1), mod_wire(adj2));
    }

    public void add_smpl(Link @out, Link in1, Link in2, int ln) {
	long pre_exp, in1_exp, in2_exp;

	// A null output only records an error against source line ln, and nothing is built.
	// Non-constant input exponents are reported, but processing still continues using their bias.
	if (@out == null) {
	    _errors.Add(ln, "out is null");
	} else {
	    if(in1.exp != null && in1.exp.width != 0) 
		_errors.Add(ln, "in1_exp is not constant");
	    if(in2.exp != null && in2.exp.width != 0) 
		_errors.Add(ln, "in2_exp is not constant");

	    if(in1.of != null || in2.of != null) {
		@out.of = new Wire(@out.name+"_of", this);
		or(@out.of, in1.of, in2.of);
	    }
	    if(in1.uf != null || in2.uf != null) {
		@out.uf = new Wire(@out.name+"_uf", this);
		or(@out.uf, in1.uf, in2.uf);
	    }
	    if(in1.nan != null || in2.nan != null) {
		@out.nan = new Wire(@out.name+"_nan", this);
		or(@out.nan, in1.nan, in2.nan);
	    }
	    @out.certain = (in1.certain && in2.certain);

	    // pre_exp becomes the output exponent. It is the smaller exponent when both inputs are
	    // certain, the larger when both are uncertain, and the uncertain input's exponent when
	    // they differ. Example: in1_exp 2 and in2_exp 5, both certain, give pre_exp 2, x_1 0 and
	    // x_2 3; both uncertain give pre_exp 5, x_1 -3 and x_2 0.
	    in1_exp = in1.exp == null ? 0 : in1.exp.bias;
	    in2_exp = in2.exp == null ? 0 : in2.exp.bias;
	    if(in1.certain && in2.certain) {
		pre_exp = in1_exp < in2_exp ? in1_exp : in2_exp;
	    } else if(!in1.certain && !in2.certain) {
		pre_exp = in1_exp > in2_exp ? in1_exp : in2_exp;
	    } else if(in1.certain && !in2.certain) {
		pre_exp = in2_exp;
	    } else if(!in1.certain && in2.certain) {
		pre_exp = in1_exp;
	    } else {
		pre_exp = 0;
	    }

	    // A zero output exponent is represented by null rather than by a constant wire, the same
	    // way null input exponents are read as 0 above.
	    if(pre_exp != 0)
		@out.exp = new Wire(@out.name+"_exp", true, 0, 0, pre_exp, this);
	    else
		@out.exp = null;
	    // x_1 and x_2 are each input's exponent above pre_exp. The output range and bias are sums
	    // of each input's value after ex_val with that offset, maximum with maximum and minimum
	    // with minimum.
	    long x_1 = in1_exp - pre_exp;
	    long x_2 = in2_exp - pre_exp;
	    @out.man.maximum = Uty.ex_val(in1.man.maximum, (int)x_1, this) + Uty.ex_val(in2.man.maximum, (int)x_2, this);
	    @out.man.minimum = Uty.ex_val(in1.man.minimum, (int)x_1, this) + Uty.ex_val(in2.man.minimum, (int)x_2, this);
	    @out.man.bias = Uty.ex_val(in1.man.bias, (int)x_1, this) + Uty.ex_val(in2.man.bias, (int)x_2, this);

	    // Each input's width grows by its exponent offset. The target is the largest of the two
	    // grown widths and out.man's existing width. Example: widths 8 and 4 with offsets 0 and 3
	    // give 8 and 7; with out.man width 6 the target is 8, so in2 gets 1 as its padding
	    // argument.
	    int in1_width = (int)(in1.man.width + in1_exp - pre_exp);
	    int in2_width = (int)(in2.man.width + in2_exp - pre_exp);
	    int target_width = (in1_width > in2_width) ? in1_width : in2_width;
	    target_width =
		(@out.man.width > target_width) 
		? @out.man.width 
		: ((in1_width > in2_width) ?in1_width :in2_width);
	  
    	    int adj1_width = target_width;

    	    ModWire adj1 = null;
    	    // Each mod_wire receives the padding needed to reach the target width and the input's
    	    // exponent offset.
    	    adj1 = mod_wire(in1.man, adj1_width - in1_width, (int)(in1_exp - pre_exp));
    	    ModWire adj2 = null;
    	    adj2 = mod_wire(in2.man, adj1_width - in2_width, (int)(in2_exp - pre_exp));

	    add(@out.man, adj1, adj2);
	}
    }

    public void sub_in_module(Link @out, Link in1, Link in2) {
	OrNodes l = null;
	Wire adj1 = null, adj2 = null, width_adj = null;

	adj1 = null; adj2 = null;
	width_adj = null;

	// For a difference the flags cross: out can overflow when in1 overflows or in2 underflows, and
	// can underflow when in1 underflows or in2 overflows.
	if(in1.of != null || in2.uf != null) {
	    @out.of = new Wire(@out.name+"_of", this);
	    or(@out.of, in1.of, in2.uf);
	}
	if(in1.uf != null || in2.of != null) {
	    @out.uf = new Wire(@out.name+"_uf", this);
	    or(@out.uf, in1.uf, in2.of);
	}
	// The NaN cases here are same-direction flags on both inputs, both flags on one input, or a
	// NaN input.
	if(_eiviron.nan_wire) {
	    if((in1.of != null && in2.of != null) ||
	       (in1.uf != null && in2.uf != null) ||
	       (in1.of != null && in1.uf != null) ||
	       (in2.of != null && in2.uf != null) ||
	       in1.nan != null || in2.nan != null) {
		l = new OrNodes();
		l.Add(in1.nan);
		l.Add(in2.nan);
		l.Add(in1.of, in2.of);
		l.Add(in1.uf, in2.uf);
		l.Add(in1.of, in1.uf);
		l.Add(in2.of, in2.uf);
		@out.nan = ors(@out.name+"_nan", l);
	    }
	}
	adj1 = new Wire("adj1", this);
	adj2 = new Wire("adj2", this);
	// Exponent alignment is identical to add_in_module; only the final node differs.
	if(@out.exp == null)
	    @out.exp = new Wire(@out.name+"_exp", this);
	if(in1.certain && in2.certain) {
	    shl_gt(adj1, @out.exp, in1.man, in1.exp, in2.exp, "_1");
	    shl_gt(adj2, in2.man, in2.exp, in1.exp, "_2");
	    if (@out.exp == null || (@out.exp.width == 0 && @out.exp.bias == 0))
		@out.exp = null;
	    @out.certain = true;

	} else if(!in1.certain && !in2.certain) {
	    shr_lt(adj1, @out.exp, in1.man, in1.exp, in2.exp, "_1");
	    shr_lt(adj2, in2.man, in2.exp, in1.exp, "_2");
	    if (@out.exp == null || (@out.exp.width == 0 && @out.exp.bias == 0))
		@out.exp = null;
	    @out.certain = false;

	} else if (in1.certain && !in2.certain) {
	    width_adj = sub("dexp", mod_wire(in1.exp), mod_wire(in2.exp));
	    shl_all(adj1, in1.man, width_adj, "w");
	    adj2 = in2.man;
	    let(@out.exp, mod_wire(in2.exp));
	    @out.certain = false;

	} else if (!in1.certain && in2.certain) {
	    width_adj = sub("dexp", mod_wire(in1.exp), mod_wire(in2.exp));
	    adj1 = in1.man;
	    shr_all(adj2, in2.man, width_adj, "w");
	    let(@out.exp, mod_wire(in1.exp));
	    @out.certain = false;
	}
	// The true flag is given only beside in2's aligned mantissa.
	add_sub(@out.man, mod_wire(adj1), false, mod_wire(adj2), true);
    }

    public void sub_smpl(Link @out, Link in1, Link in2, int ln) {
	long pre_exp, in1_exp, in2_exp;

	if (@out == null) {
	    _errors.Add(ln, "out is null");
	} else {
	    if(in1.exp != null && in1.exp.width != 0) 
		_errors.Add(ln, "in1_exp is not constant");
	    if(in2.exp != null && in2.exp.width != 0) 
		_errors.Add(ln, "in2_exp is not constant");

	    // Same checks as add_smpl, but with the crossed of/uf OR used in sub_in_module.
	    if(in1.of != null || in2.uf != null) {
		@out.of = new Wire(@out.name+"_of", this);
		or(@out.of, in1.of, in2.uf);
	    }
	    if(in1.uf != null || in2.of != null) {
		@out.uf = new Wire(@out.name+"_uf", this);
		or(@out.uf, in1.uf, in2.of);
	    }
	    if(in1.nan != null || in2.nan != null) {
		@out.nan = new Wire(@out.name+"_nan", this);
		or(@out.nan, in1.nan, in2.nan);
	    }
	    @out.certain = (in1.certain && in2.certain);

	    // pre_exp follows the same rule as in add_smpl.
	    in1_exp = in1.exp == null ? 0 : in1.exp.bias;
	    in2_exp = in2.exp == null ? 0 : in2.exp.bias;
	    if(in1.certain && in2.certain) {
		pre_exp = in1_exp < in2_exp ? in1_exp : in2_exp;
	    } else if(!in1.certain && !in2.certain) {
		pre_exp = in1_exp > in2_exp ? in1_exp : in2_exp;
	    } else if(in1.certain && !in2.certain) {
		pre_exp = in2_exp;
	    } else if(!in1.certain && in2.certain) {
		pre_exp = in1_exp;
	    } else {
		pre_exp = 0;
	    }

	    if(pre_exp != 0)
		@out.exp = new Wire(@out.name+"_exp", true, 0, 0, pre_exp, this);
	    else
		@out.exp = null;
	    long x_1 = in1_exp - pre_exp;
	    long x_2 = in2_exp - pre_exp;
	    // Interval subtraction: the largest difference pairs in1's maximum with in2's minimum, and
	    // the smallest pairs in1's minimum with in2's maximum. If the aligned ranges are 0..10 and
	    // 2..3, the result range is -3..8.
	    @out.man.maximum = Uty.ex_val(in1.man.maximum, (int)x_1, this) - Uty.ex_val(in2.man.minimum, (int)x_2, this);
	    @out.man.minimum = Uty.ex_val(in1.man.minimum, (int)x_1, this) - Uty.ex_val(in2.man.maximum, (int)x_2, this);
	    @out.man.bias = Uty.ex_val(in1.man.bias, (int)x_1, this) - Uty.ex_val(in2.man.bias, (int)x_2, this);

	    // Width alignment is the same as in add_smpl.
	    int in1_width = (int)(in1.man.width + in1_exp - pre_exp);
	    int in2_width = (int)(in2.man.width + in2_exp - pre_exp);
	    int target_width = (in1_width > in2_width) ? in1_width : in2_width;
	    target_width =
		(@out.man.width > target_width) 
		? @out.man.width 
		: ((in1_width > in2_width) ?in1_width :in2_width);
	  
    	    int adj1_width = target_width;

    	    ModWire adj1 = null;
    	    adj1 = mod_wire(in1.man, adj1_width - in1_width, (int)(in1_exp - pre_exp));
    	    ModWire adj2 = null;
    	    adj2 = mod_wire(in2.man, adj1_width - in2_width, (int)(in2_exp - pre_exp));

	    sub(@out.man, adj1, adj2);
	}
    }

    public void compare(Link @out, Link in1, Link in2, bool not, bool eq) {
	Wire 
	    adj1 = null, adj2 = null, n_10 = null, n_01 = null,
	    of = null, nan = null,
	    smpl1 = null, smpl2 = null,
	    tmp_man1 = null;
	OrNodes orn = null, man_10 = null, man_11 = null, 
	    man_01 = null, nan_0 = null;
	int adj1_exp, adj2_exp;

	adj1 = null; adj2 = null; n_10 = null; n_01 = null;
	of = null; nan = null;
	smpl1 = null; smpl2 = null;
	tmp_man1 = null;

	orn = null; man_10 = null; man_11 = null; 
	man_01 = null; nan_0 = null;

	// Non-constant exponents take the wire-shift alignment path, as in add_in_module, and the
	// aligned difference becomes dman. Constant or null exponents take the arithmetic path below.
	// Either way, tmp_man1 ends up as the aligned in1 mantissa minus in2's.
	if ((in1.exp != null && in1.exp.width != 0) ||
	    (in2.exp != null && in2.exp.width != 0)) {
	    adj1 = new Wire("adj1", this);
	    adj2 = new Wire("adj2", this);
	    if(in1.certain && in2.certain) {
		shl_gt(adj1, in1.man, in1.exp, in2.exp, "_1");
		shl_gt(adj2, in2.man, in2.exp, in1.exp, "_2");
		@out.certain = true;
	    } else if(!in1.certain && !in2.certain) {
		shr_lt(adj1, in1.man, in1.exp, in2.exp, "_1");
		shr_lt(adj2, in2.man, in2.exp, in1.exp, "_2");
		@out.certain = false;
	    } else if(in1.certain && !in2.certain) {
		n_10 = sub("dexp", mod_wire(in1.exp), mod_wire(in2.exp));
		shl_all(adj1, in1.man, n_10, "w");
		adj2 = in2.man;
		@out.certain = false;
	    } else if(!in1.certain && in2.certain) {
		n_01 = sub("dexp", mod_wire(in1.exp), mod_wire(in2.exp));
		adj1 = in1.man;
		shr_all(adj2, in2.man, n_01, "w");
		@out.certain = false;
	    }
	    tmp_man1 = sub("dman", mod_wire(adj1), mod_wire(adj2));
	}else {
	    // Offsets come from the exponent biases. Example with exponents 3 and 1: both certain
	    // gives adj1_exp 2 and adj2_exp 0; both uncertain gives adj1_exp 0 and adj2_exp -2. With
	    // one certain input, the offset goes on the certain input, signed by which side it is on.
	    long in1_exp = in1.exp == null ? 0 : in1.exp.bias;
	    long in2_exp = in2.exp == null ? 0 : in2.exp.bias;
	    long adj_exp = in1_exp - in2_exp;
	    adj1_exp = 0; adj2_exp = 0;
	    if(in1.certain && in2.certain) {
		if(adj_exp > 0)
		    adj1_exp = (int)adj_exp;
		else 
		    adj2_exp = (int)-adj_exp;
	    } else if(!in1.certain && !in2.certain) {
		if(adj_exp > 0) 
		    adj2_exp = (int)-adj_exp;
		else 
		    adj1_exp = (int)adj_exp;
	    } else if(in1.certain && !in2.certain) {
		adj1_exp = (int)adj_exp;
	    } else if(!in1.certain && in2.certain) {
		adj2_exp = (int)-adj_exp;
	    }
	    // When an offset is needed, the difference range comes from s_max and s_min after ex_val
	    // with each offset. Both mantissas go through simple and are then padded to tmp_man1's
	    // width, less their offset.
	    if(adj1_exp != 0 || adj2_exp != 0) {
		long max1, min1;
		max1 = Uty.ex_val(in1.man.s_max, adj1_exp, this) - Uty.ex_val(in2.man.s_min, adj2_exp, this);
		min1 = Uty.ex_val(in1.man.s_min, adj1_exp, this) - Uty.ex_val(in2.man.s_max, adj2_exp, this);
		tmp_man1 = tmp_wire(in1.certain && in2.certain ? true : false, min1, max1, 0);
		smpl1 = simple(in1.man);
		smpl2 = simple(in2.man);

		sub(tmp_man1, 
		    mod_wire(smpl1, tmp_man1.width - smpl1.width - adj1_exp, adj1_exp),
		    mod_wire(smpl2, tmp_man1.width - smpl2.width - adj2_exp, adj2_exp));
	    } else {			  
		// No offset: plain interval subtraction of the mantissas, with the bias difference kept on
		// the temporary.
		long max1, min1, bias1;
		min1 = in1.man.minimum - in2.man.maximum;
		max1 = in1.man.maximum - in2.man.minimum;
		bias1 = in1.man.bias - in2.man.bias;
		tmp_man1 = tmp_wire(in1.certain && in2.certain ? true : false, min1, max1, bias1); 

		sub(tmp_man1, 
		    mod_wire(in1.man),
		    mod_wire(in2.man));
	    }
	}

	// nan_0 gathers the invalid-comparison conditions: same-direction flags on both inputs, both
	// flags on one input, or a NaN input.
	nan_0 = new OrNodes();
	nan_0.Add(in1.of, in2.of);
	nan_0.Add(in1.uf, in2.uf);
	nan_0.Add(in1.of, in1.uf);
	nan_0.Add(in2.of, in2.uf);
	nan_0.Add(in1.nan);
	nan_0.Add(in2.nan);
	// With NaN wires enabled the condition drives out.nan. Otherwise it drives out.of, and out.uf
	// is set equal to it; nan then refers to the of wire, so the result terms below treat both
	// modes alike.
	if(_eiviron.nan_wire) { 
	    @out.nan = new Wire(@out.name+"_nan", true, 0, 1, 0, this);
	    nan = @out.nan;
	    ors(@out.nan, nan_0);
	} else {
	    @out.of = new Wire(@out.name+"_of", true, 0, 1, 0, this);
	    @out.uf = new Wire(@out.name+"_uf", true, 0, 1, 0, this);
	    of = @out.of;
	    nan = of;
	    ors(of, nan_0);
	    let(@out.uf, mod_wire(of));
	}
	// eq selects an equality test on the difference, and not selects the complemented result. The
	// sign of nan_result decides whether the NaN condition becomes an Add term or a Sub term, or
	// is left out when zero.
	if(eq) {
	    if(not) {
		orn = new OrNodes();
		// Inequality ORs is_true of the difference with every input flag; NaN is only considered
		// when it is not a constant-zero wire.
		orn.Add(is_true(tmp_man1));
		orn.Add(in1.of);
		orn.Add(in1.uf);
		orn.Add(in2.of);
		orn.Add(in2.uf);
		if(nan != null && (nan.width != 0 || nan.bias != 0)) {
		    if(_eiviron.nan_result > 0)
			orn.Add(nan);
		    else if(_eiviron.nan_result < 0)
			orn.Sub(nan);
		}
		ors(@out.man, orn);
	    }else{
		man_11 = new OrNodes();
		// Equality takes the negated is_true of the difference, with each input flag as a Sub
		// term.
		man_11.Add(this.not(is_true(tmp_man1)));
		man_11.Sub(in1.of);
		man_11.Sub(in1.uf);
		man_11.Sub(in2.of);
		man_11.Sub(in2.uf);
		if(_eiviron.nan_result > 0)
		    man_11.Add(nan);
		else if(_eiviron.nan_result < 0)
		    man_11.Sub(nan);
		ors(@out.man, man_11);
	    }


	} else {
	    if(not) {
		man_10 = new OrNodes();
		// Ordering uses sgn of the difference. This complemented form takes not of sgn, with
		// in1.of and in2.uf as Add terms and in1.uf and in2.of as Sub terms; the plain form below
		// swaps those roles.
		man_10.Add(this.not(sgn(tmp_man1)));
		man_10.Add(in1.of);
		man_10.Add(in2.uf);
		man_10.Sub(in1.uf);
		man_10.Sub(in2.of);
		if(_eiviron.nan_result > 0)
		    man_10.Add(nan);
		else if(_eiviron.nan_result < 0)
		    man_10.Sub(nan);
		ors(@out.man, man_10);
	    }else{
		man_01 = new OrNodes();
		man_01.Add(sgn(tmp_man1));
		man_01.Add(in1.uf);
		man_01.Add(in2.of);
		man_01.Sub(in1.of);
		man_01.Sub(in2.uf);
		if(_eiviron.nan_result > 0)
		    man_01.Add(nan);
		else if(_eiviron.nan_result < 0)
		    man_01.Sub(nan);
		ors(@out.man, man_01);
	    }
	}
    }
    // contour

    // shl
    public void shl(Wire @out, Wire s_in1, Wire s_cnt, int bit) {
	Wire tmp1 = null;
	int under;
	ModWire w1 = null, w2 = null, w3 = null;

	w1 = null; w2 = null; w3 = null;
	tmp1 = null;

	// Builds one shift stage controlled by a single bit of s_cnt. A bias on the count or a bit
	// position outside its width is only logged, and building continues.
	if(@out == null) {
	    _list.Add(
		string.Format("*** error(shift_left): out is null. in1({0}), cnt({1}), bit({2})",
			      s_in1, s_cnt, bit));
	} else {
	    if(s_cnt.bias != 0) {
		_list.Add(
		    string.Format("*** error(shl:{0}): s_cnt has bias({1})",
				  name, s_cnt.bias));
	    }
	    if (bit < 0 || bit >= s_cnt.width) {
		_list.Add(
		    string.Format("*** error(shl:{0}): bit({1}) >= s_cnt->width({2})",
				  name, bit, s_cnt.width));
	    }

	    // A missing input, or a constant-zero input, makes the output a certain constant zero.
	    if (s_in1 == null || (s_in1.width == 0 && s_in1.bias == 0)) {
		@out.set_prop(true, 0, 0, 0);
		return;
	    }

	    // under becomes this stage's shift amount: the exp2 value of bit, negated when s_cnt is sd
	    // and bit is its top position. Example: a 4-bit sd count gives a negative amount for bit 3
	    // and positive amounts for bits 0 to 2.
	    under = (s_cnt.sd && bit == s_cnt.width - 1) ? 1 : 0;
	    bool under_bool = (under != 0);

	    under = (int)(under_bool ? -Uty.exp2(bit, "shl:rev", _list) : Uty.exp2(bit, "shl:non", _list));
	    // w1 is the select taken from s_cnt at position bit. mpx is given the select, then the
	    // shifted operand, then the unshifted one.
	    w1 = mod_wire(s_cnt, 1 - s_cnt.width + bit, -bit);
	    if(s_in1.width == 0) {
		long shl_bias1, bias1;
		bias1 = s_in1.bias;
		shl_bias1 = Uty.ex_val(bias1, under, this);
		// A constant input needs no range computation: both alternatives are constant wires built
		// from the original and shifted bias.
		mpx(@out, w1,
		    mod_s_wire(shl_bias1, true),
		    mod_s_wire(bias1, true));
	    } else {
		long max, min;
		tmp1 = simple(s_in1);
		// The output range must hold both the unshifted and the shifted values, so it takes the
		// smaller minimum and the larger maximum of the two.
		min = (tmp1.minimum < Uty.ex_val(tmp1.minimum, under, this)) ? tmp1.minimum : Uty.ex_val(tmp1.minimum, under, this);
		max = (tmp1.maximum > Uty.ex_val(tmp1.maximum, under, this)) ? tmp1.maximum : Uty.ex_val(tmp1.maximum, under, this);
		@out.set_prop(tmp1.certain, min, max, 0);
		w2 = mod_s_wire(tmp1, @out.width - tmp1.width, 0);
		w3 = mod_s_wire(tmp1, @out.width - tmp1.width - under, under);
		mpx(@out, w1, w3, w2);
	    }
	}
    }

    /// <summary>
    /// Same as the stage above, but it builds and returns a new wire called name instead of filling
    /// out, and has no null-output check.
    /// </summary>
    public Wire shl(string name, Wire in1, Wire s_cnt, int bit) {
	Wire result = null;
	ModWire w1 = null, w2 = null, w3 = null;
	Wire tmp1 = null;

	w1 = null; w2 = null; w3 = null;
	result = null;
	tmp1 = null;

	if(s_cnt.bias != 0) {
	    _list.Add(
		string.Format("*** error(shl:{0}): s_cnt has bias({1})",
			      name, s_cnt.bias));
	}
	if (bit < 0 || bit >= s_cnt.width) {
	    _list.Add(
		string.Format("*** error(shl:{0}): bit({1}) >= s_cnt->width({2})",
			      name, bit, s_cnt.width));
	}

	if (in1 == null || (in1.width == 0 && in1.bias == 0)) {
	    result = new Wire(name, true, 0, 0, 0, this);
	    return result;
	}

	int under = (s_cnt.sd && bit == s_cnt.width - 1) ? 1 : 0;
	bool under_bool = (under != 0);

	under = (int)(under_bool ? -Uty.exp2(bit, "shl:rev2", _list) : Uty.exp2(bit, "shl:non2", _list));
	w1 = mod_wire(s_cnt, 1 - s_cnt.width + bit, -bit);
	if(in1.width == 0) {
	    long shl_bias;
	    long bias1, bias1_max, bias1_min;

	    bias1 = in1.bias;
	    shl_bias = Uty.ex_val(bias1, under, this);
	    // For a constant input the result range spans the original and the shifted bias, since
	    // either can be selected.
	    bias1_min = (bias1 < shl_bias ? bias1 : shl_bias);
	    bias1_max = (bias1 > shl_bias ? bias1 : shl_bias);
	    result = new Wire(name, in1.certain, bias1_min, bias1_max, 0, this);
	    mpx(result, w1, mod_s_wire(shl_bias, true), mod_s_wire(bias1, true));
	    return result;
	}else {
	    long max, min;
	    tmp1 = simple(in1);
	    min = (tmp1.minimum < Uty.ex_val(tmp1.minimum, under, this)) ? tmp1.minimum : Uty.ex_val(tmp1.minimum, under, this);
	    max = (tmp1.maximum > Uty.ex_val(tmp1.maximum, under, this)) ? tmp1.maximum : Uty.ex_val(tmp1.maximum, under, this);
	    result = new Wire(name, tmp1.certain, min, max, 0, this);
	    w2 = mod_s_wire(tmp1, result.width - tmp1.width, 0);
	    w3 = mod_s_wire(tmp1, result.width - tmp1.width - under, under);
	    mpx(result, w1, w3, w2);
	    return result;
	}
    }

    public void shl(Wire @out, Wire s_in, Wire a_cnt, string name) {
	Wire preWire = null;
	Wire curWire = null;
	long mask;

	preWire = s_in;
	// Chains one stage per bit of a_cnt: stage i uses bit i to select between preWire shifted by
	// exp2(i) and preWire unchanged. Only the last stage writes into out; earlier stages get
	// intermediate wires named w{name}_{i}. A zero-width a_cnt builds nothing and leaves out
	// untouched.
	for(var i = 0; i < a_cnt.width; ++i) {
	    mask = Uty.exp2(i);

	    if(i == a_cnt.width - 1) curWire = @out;
	    else curWire = new Wire(string.Format("w{0}_{1}", name, i), this);
	    // Each stage's range is the union of the previous range and its shifted bounds, with zero
	    // bias.
	    curWire.set_prop(preWire.certain,
			     ((Uty.ex_val(preWire.minimum, (int)mask, this) < preWire.minimum) ?
			      Uty.ex_val(preWire.minimum, (int)mask, this) :
			      preWire.minimum),
			     ((Uty.ex_val(preWire.maximum, (int)mask, this) > preWire.maximum) ?
			      Uty.ex_val(preWire.maximum, (int)mask, this) :
			      preWire.maximum),	
			     0);
	    mod_node(Node.MPX, curWire,
		     mod_wire(a_cnt, 1 - a_cnt.width + i, -i),
		     mod_wire(preWire, (int)mask),
		     mod_wire(preWire));
	    preWire = curWire;
	}
    }

    public void shlb(Wire @out, Wire s_in, Wire a_cnt, string name) {
	Wire preWire;
	Wire curWire;
	int i;
	long mask;
	preWire = s_in;
	// Like the chained shl but one stage shorter: bits 0 to width-2 of a_cnt get stages, and the
	// last of those writes out. An a_cnt of width 5 gives stages 0..3; a width of 1 or less builds
	// nothing.
	for(i = 0; i < a_cnt.width - 1; ++i) {
	    mask = Uty.exp2(i);
	    // The shift amount is capped at the current wire's width; a 3-bit wire at stage 2 uses 3
	    // instead of the exp2 value.
	    if(mask > preWire.width) mask = preWire.width;
	    if(i == a_cnt.width - 2) curWire = @out;
	    else curWire = new Wire(string.Format("w{0}_{1}", name, i), this);

	    curWire.set_prop(preWire.certain,
			     ((preWire.minimum < Uty.ex_val(preWire.minimum, (int)mask, this)) ? preWire.minimum : Uty.ex_val(preWire.minimum, (int)mask, this)),
			     ((preWire.maximum > Uty.ex_val(preWire.maximum, (int)mask, this)) ? preWire.maximum : Uty.ex_val(preWire.maximum, (int)mask, this)),
			     0);
	    mod_node(Node.MPX, curWire,
		     mod_wire(a_cnt, 1 - a_cnt.width + i, -i),
		     mod_wire(preWire, (int)mask),
		     mod_wire(preWire));
	    preWire = curWire;
	}
    }
    // shl

    // shr
    public void shr(Wire @out, Wire s_in1, Wire s_cnt, int bit) {
	Wire tmp1 = null;
	int under;
	ModWire w1 = null, w2 = null, w3 = null;

	w1 = null; w2 = null; w3 = null;
	tmp1 = null;

	// Right-shift counterpart of the single-bit shl stage, with the same log-and-continue checks.
	// The amount's sign is reversed: negative for ordinary bits and positive for the top bit of an
	// sd count.
	if(@out == null) {
	    _list.Add(
		string.Format("*** error(shift_left): out is null. in1({0}), cnt({1}), bit({2})",
			      s_in1, s_cnt, bit));
	} else {
	    if(s_cnt.bias != 0) {
		_list.Add(
		    string.Format("*** error(shl:{0}): s_cnt has bias({1})",
				  name, s_cnt.bias));
	    }
	    if (bit < 0 || bit >= s_cnt.width) {
		_list.Add(
		    string.Format("*** error(shl:{0}): bit({1}) >= s_cnt->width({2})",
				  name, bit, s_cnt.width));
	    }

	    if (s_in1 == null || (s_in1.width == 0 && s_in1.bias == 0)) {
		@out.set_prop(true, 0, 0, 0);
		return;
	    }

	    under = (s_cnt.sd && bit == s_cnt.width - 1) ? 1 : 0;
	    bool under_bool = (under != 0);

	    under = (int)(under_bool ? Uty.exp2(bit, "shr:rev", _list) : -Uty.exp2(bit, "shr:non", _list));
	    w1 = mod_wire(s_cnt, 1 - s_cnt.width + bit, -bit);
	    if(s_in1.width == 0) {
		long shr_bias1, bias1;
		bias1 = s_in1.bias;
		shr_bias1 = Uty.ex_val(bias1, under, this);
		mpx(@out, w1,
		    mod_s_wire(shr_bias1, true),
		    mod_s_wire(bias1, true));
	    } else {
		long max, min;
		tmp1 = simple(s_in1);
		under = (s_cnt.sd && bit == s_cnt.width - 1) ? 1 : 0;
		under_bool = (under != 0);
		under = (int)(under_bool ? Uty.exp2(bit, "shr:rev2", _list) : -Uty.exp2(bit, "shr:non2", _list));
		// As in shl, the output range covers both the shifted and the unshifted bounds, and mpx
		// gets the shifted operand before the unshifted one.
		min = (tmp1.minimum < Uty.ex_val(tmp1.minimum, under, this)) ? tmp1.minimum : Uty.ex_val(tmp1.minimum, under, this);
		max = (tmp1.maximum > Uty.ex_val(tmp1.maximum, under, this)) ? tmp1.maximum : Uty.ex_val(tmp1.maximum, under, this);
		@out.set_prop(tmp1.certain, min, max, 0);

		w1 = mod_wire(s_cnt, 1 - s_cnt.width + bit, -bit);
		w2 = mod_s_wire(tmp1, @out.width - tmp1.width, 0);
		w3 = mod_s_wire(tmp1, @out.width - tmp1.width - under, under);
		mpx(@out, w1, w3, w2);
	    }
	}
    }
    // shr
}
}
