/*
 * Derives one-bit flag wires from numeric wires and links: whether a value is true or zero,
 * whether a link is NaN, has overflowed, or is true-or-overflowed, and whether it is false. Before
 * adding nodes to this module and caching the new flag, each builder returns a flag already cached
 * on the wire or link, or takes a shortcut such as a constant result from the signed range
 * s_min..s_max. is_true(Link) and is_false(Link) sit on top: they call never_nan and ever_nan,
 * build on true_over, which ORs over() with is_true(link.man), and apply _eiviron.nan_result to
 * is_nan. The set_min/set_max helpers fix or multiplex a link's mantissa and exponent to range
 * limits.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Op = BELVIFEN.Node;

namespace BELVIFEN
{
    public partial class Module
    {
        #region Generating Flag Wires
        /* this functions generate flag wires from numerical wires */
        /* these flag wires(in general) are not part of any post-module, but MUST be allocated */
        /* to any connected pre-module */

        // always allocated to above_zero module
        public Wire is_true(Link link)
        {
            // A link that can never be NaN needs no NaN handling, so the flag is true_over alone;
            // this result is returned before the cache check and is not stored in _is_true.
            if (never_nan(link)) // if never nan
            {
                return true_over(link);
            }
            if (link._is_true != null)
            {
                return link._is_true;
            }

            // nan_result decides how a NaN input counts: -1 builds true_over AND NOT NaN, 0
            // ignores NaN, and 1 builds true_over OR NaN; any other value leaves _is_true unset,
            // so null is returned.
            switch(_eiviron.nan_result)
            {
            case -1: // unpredictable
                link._is_true = new Wire("true_" + link.name, this);
                // When ever_nan finds NaN certain, no node is built and the flag is fixed through
                // set_prop instead; case -1 passes a last argument of 0 here, case 1 a last
                // argument of 1.
                if (ever_nan(link)) // if always nan
                    {
                        link._is_true.set_prop(true, 0, 0, 0);
                    }
                    else
                    {
                        and_not(link._is_true, true_over(link), is_nan(link));
                    }
                break;

            case 0:
                link._is_true = true_over(link);
                break;

            case 1: // nan || true
                link._is_true = new Wire("true_" + link.name, this);
                if (ever_nan(link)) // if always nan
                    {
                        link._is_true.set_prop(true, 0, 0, 1);
                    }
                    else
                    {
                        or(link._is_true, true_over(link), is_nan(link));
                    }
                break;
            }

            return link._is_true;
        }

        // always allocated to above_zero module
        public Wire is_true(Wire wire)
        {
            // A missing wire, or one with zero width and zero bias, counts as zero, so its truth
            // flag is the constant tmp_flag(false).
            if (wire == null || (wire.width == 0 && wire.bias == 0))
            {
                return tmp_flag(false);
            }

            if (wire.is_true != null)
            {
                return wire.is_true;
            }

            // Values inside ±near_zero count as zero: a certain wire uses 0, otherwise
            // _eiviron.near_zero - 1, so a near_zero of 4 gives the band -3..3.
            long near_zero;
            if (wire.certain)
            {
                near_zero = 0;
            }
            else
            {
                near_zero = _eiviron.near_zero - 1;
            }

            // is_true
            long minus_nz = -near_zero;
            // The range settles constant cases without nodes: a certain wire with s_min 1 and
            // s_max 5 has 0 < 1 and gives tmp_flag(true); s_min -3 and s_max 3 with near_zero 3
            // lies wholly in the band and gives tmp_flag(false). These constant flags are not
            // cached on the wire.
            if (wire.s_max < minus_nz || near_zero < wire.s_min)
            {
                return tmp_flag(true);
            }
            if (minus_nz <= wire.s_min && wire.s_max <= near_zero)
            {
                return tmp_flag(false);
            }

            // An existing is_zero flag is reused by inverting it, so is_true is exactly its
            // inverse and no second reduction is built.
            if (wire.is_zero != null)
            {
                ModWire m_w = mod_wire(wire.is_zero);
                m_w.invert_not();

                wire.is_true = let("t_" + wire.name, m_w);
                wire.is_true.set_prop(true, 0, 1, 0);
                return wire.is_true;
            }
            // Without noise bits, or for a certain wire, the flag is set_redor over simple(wire);
            // the other branch builds it over abs(wire) with -noise_bits passed to mod_wire, so
            // negative and positive values are handled alike.
            if (_eiviron.noise_bits == 0 || wire.certain)
            {
                wire.is_true = new Wire("t_" + wire.name, true, 0, 1, 0, this);
                ModWire m_w = mod_wire(simple(wire), 0, 0);
                m_w.set_redor();

                let(wire.is_true, m_w);
                wire.is_true.set_prop(true, 0, 1, 0);

                // wire.simple.is_true is needed for this module
                // ModWire requires simple wire
                // enlarge wire .. does not resolve alphas
                if (wire.simple != null)
                {
                    // Storing the same flag on wire.simple lets a later is_true(wire.simple)
                    // return it from the cache instead of building another one.
                    wire.simple.is_true = wire.is_true;
                }

                return wire.is_true;
            }
            else
            {
                wire.is_true = new Wire("t_" + wire.name, this);
                ModWire m_w = mod_wire(abs(wire), 0, - _eiviron.noise_bits);
                m_w.set_redor();

                let(wire.is_true, m_w);
                wire.is_true.set_prop(true, 0, 1, 0);

                // ModWire requires simple wire
                if (wire.simple != null)
                {
                    wire.simple.is_true = wire.is_true;
                }

                return wire.is_true;
            }

        } // Wire is_true()


        // always allocated to above_zero module
        public Wire is_zero(Wire wire)
        {
            // is_zero mirrors is_true: the same null, range and noise tests with the constant
            // results swapped, and each built flag gets invert_not after set_redor.
            if (wire == null || (wire.width == 0 && wire.bias == 0))
            {
                return tmp_flag(true);
            }

            if (wire.is_zero != null)
            {
                return wire.is_zero;
            }


            long near_zero;
            if (wire.certain)
            {
                near_zero = 0;
            }
            else
            {
                near_zero = _eiviron.near_zero - 1;
            }

            long minus_nz = -near_zero;
            if (wire.s_max < minus_nz || near_zero < wire.s_min)
            {
                return tmp_flag(false);
            }

            if (minus_nz <= wire.s_min && wire.s_max <= near_zero)
            {
                return tmp_flag(true);
            }

            // An existing is_true is inverted rather than rebuilt; with the matching step in
            // is_true, whichever flag of a wire is built first becomes the base of the other.
            if (wire.is_true != null)
            {
                ModWire m_w = mod_wire(wire.is_true);
                m_w.invert_not();

                wire.is_zero = let("iz_" + wire.name, m_w);
                wire.is_zero.set_prop(true, 0, 1, 0);
                return wire.is_zero;
            }
            if (_eiviron.noise_bits == 0 || wire.certain)
            {
                wire.is_zero = new Wire("iz_" + wire.name, true, 0, 1, 0, this);
                ModWire m_w = mod_wire(simple(wire), 0, 0);
                m_w.set_redor();
                m_w.invert_not();

                let(wire.is_zero, m_w);
                wire.is_zero.set_prop(true, 0, 1, 0);

                // wire.simple.is_zero is needed for this module
                // ModWire requires simple wire
                // enlarge wire .. does not resolve alphas
                if (wire.simple != null)
                {
                    wire.simple.is_zero = wire.is_zero;
                }

                return wire.is_zero;
            }
            else
            {
                wire.is_zero = new Wire("iz_" + wire.name, this);
                ModWire m_w = mod_wire(abs(wire), 0, - _eiviron.noise_bits);
                m_w.set_redor();
                m_w.invert_not();

                let(wire.is_zero, m_w);
                wire.is_zero.set_prop(true, 0, 1, 0);

                // ModWire requires simple wire
                if (wire.simple != null)
                {
                    wire.simple.is_zero = wire.is_zero;
                }

                return wire.is_zero;
            }

        } // Wire is_zero()

        
        // always allocated to above_zero module
        public Wire is_nan(Link link)
        {
            // With _eiviron.nan_wire set, or once _nan is cached, the stored _nan is returned as
            // is; in the nan_wire case that can be null.
            if (_eiviron.nan_wire || link._nan != null)
            {
                return link._nan;
            }

            // Only when both overflow and underflow are live is an AND built, combining them
            // into one NaN signal.
            if (link._of != null && 
                (link._of.width != 0 || link._of.bias != 0)
                && link._uf != null && 
                (link._uf.width != 0 || link._uf.bias != 0))
            {
                // _nan = _of & _uf
                link._nan = new Wire(link.name + "_nan", this);
                mod_node(Op.AND, link._nan, mod_wire(link._of), mod_wire(link._uf));
                link._nan.set_prop(true, 0, 1, 0);
                return link._nan;
            }
            // If only one of _of and _uf is live, that one is returned directly; when both are
            // dead this test returns _uf, which is then null or a dead wire.
            if (link._of == null || 
                (link._of.width == 0 && link._of.bias == 0))
            {
                return link._uf;
            }
            if (link._uf == null || 
                (link._uf.width == 0 && link._uf.bias == 0))
            {
                return link._of;
            }
            return null;
 
        } // Wire is_nan()


        [return: MarshalAs(UnmanagedType.U1)]
        public bool never_nan(Link link)
        {
            // With nan_wire the single link.nan wire decides; otherwise NaN needs both of and uf,
            // so a link lacking either one can never be NaN.
            if (_eiviron.nan_wire)
            {
                if (link.nan == null || 
                    (link.nan.width == 0 && link.nan.bias == 0))
                {
                    return true;
                }
                return false;
            }

            if (link.of == null || 
                (link.of.width == 0 && link.of.bias == 0))
            {
                return true;
            }
            if (link.uf == null || 
                (link.uf.width == 0 && link.uf.bias == 0))
            {
                return true;
            }
            return false;
 
        } // never_nan()


        [return: MarshalAs(UnmanagedType.U1)]
        public bool ever_nan(Link link)
        {
            // NaN is certain only when its wires' ranges exclude zero: with nan_wire that is
            // link.nan, otherwise both of and uf, e.g. each with s_min 1 and s_max 1. A range that
            // includes zero gives false, so false here does not mean NaN is impossible.
            if (_eiviron.nan_wire)
            {
                if (link.nan != null && 
                    (link.nan.s_max < 0 || link.nan.s_min > 0))
                {
                    return true;
                }
                return false;
            }


            if (link.of != null && 
                (link.of.s_max < 0 || link.of.s_min > 0))
            {
                if (link.uf != null && 
                    (link.uf.s_max < 0 || link.uf.s_min > 0))
                {
                    return true;
                }
            }

            return false;
 
        } // ever_nan()


        public Wire over(Link link)
        {
            // Only the built OR is cached in _over; the shortcuts below return an existing wire
            // without caching, and two dead flags give null.
            if (link._over != null)
            {
                return link._over;
            }

            if (link._of == null || 
                (link._of.width == 0 && link._of.bias == 0))
            {
                if (link._uf == null || 
                    (link._uf.width == 0 && link._uf.bias == 0))
                {
                    return null;
                }
            }
            if (link._uf == null || 
                (link._uf.width == 0 && link._uf.bias == 0))
            {
                return link._of;
            }
            if (link._of == null || 
                (link._of.width == 0 && link._of.bias == 0))
            {
                return link._uf;
            }
            // With both flags live, one with non-zero bias is returned directly in place of the
            // OR, _of being checked before _uf.
            if (link._of.bias != 0)
            {
                return link._of;
            }
            if (link._uf.bias != 0)
            {
                return link._uf;
            }

            // _over = _of | _uf
            link._over = new Wire("ov_" + link.name, this);
            mod_node(Op.OR, link._over, mod_wire(link._of), mod_wire(link._uf));
            link._over.set_prop(true, 0, 1, 0);
            return link._over;
 
        } // Wire over()


        [return: MarshalAs(UnmanagedType.U1)]
        public bool never_true(Wire wire)
        {
            // never_true and ever_true use the band ±(2^noise_bits - 1), not the
            // _eiviron.near_zero - 1 band of is_true and is_zero; noise_bits 3 gives ±7.
            long near_zero;
            if (wire.certain)
            {
                near_zero = 0;
            }
            else
            {
                near_zero = Uty.exp2(_eiviron.noise_bits) - 1;
            }

            // The whole range lies in the band: s_min -5 and s_max 6 with a band of 7 is never
            // true.
            if (wire.s_min >= -near_zero && wire.s_max <= near_zero)
            {
                return true;
            }
            return false;
 
        } // never_true()


        [return: MarshalAs(UnmanagedType.U1)]
        public bool ever_true(Wire wire)
        {
            long near_zero;
            if (wire.certain)
            {
                near_zero = 0;
            }
            else
            {
                near_zero = Uty.exp2(_eiviron.noise_bits) - 1;
            }

            // The whole range lies outside the band on one side: s_max -8 or s_min 8 with a band
            // of 7 is ever true; a range straddling the band edge gives false from both this and
            // never_true.
            if (wire.s_max < -near_zero || near_zero < wire.s_min)
            {
                return true;
            }
            return false;
 
        } // ever_true()


        public Wire true_over(Link link)
        {
            // As in over, only the OR built at the end is cached; the shortcuts return an existing
            // flag uncached.
            if (link._true_over != null)
            {
                return link._true_over;
            }

            // With no live over flag the mantissa's truth flag alone decides; a mantissa that is
            // never true leaves over alone, and a non-zero bias on either operand returns that
            // operand instead of building the OR.
            if (over(link) == null ||
                (over(link).width == 0 && over(link).bias == 0))
            {
                return is_true(link.man);
            }
            if (never_true(link.man))
            {
                return over(link);
            }
            if (over(link).bias != 0)
            {
                return over(link);
            }
            if (is_true(link.man).bias != 0)
            {
                return is_true(link.man);
            }

            link._true_over = new Wire("tv_" + link.name, this);
            mod_node(Op.OR, link._true_over, mod_wire(over(link)), mod_wire(is_true(link.man)));
            link._true_over.set_prop(true, 0, 1, 0);
            return link._true_over;
 
        } // Wire true_over()


        // always allocated to above_zero module
        public Wire is_false(Link link)
        {
            // is_false follows is_true with the NaN handling reversed: -1 counts NaN as false
            // through OR, 1 excludes NaN through and_not, and 0 ignores it.
            if (never_nan(link)) // if never nan
            {
                return not(true_over(link));
            }
            if (link._is_false != null)
            {
                return link._is_false;
            }

            switch(_eiviron.nan_result)
            {
            case -1: // unpredictable
                link._is_false = new Wire("false_" + link.name, this);
                // When NaN is certain the flag is fixed through set_prop, with a last argument of
                // 1 for case -1 and 0 for case 1, the reverse of is_true.
                if (ever_nan(link)) // if always nan
                {
                    link._is_false.set_prop(true, 0, 0, 1);
                }
                else
                {
                    or(link._is_false, not(true_over(link)), is_nan(link));
                }
                break;

            case 0:
                link._is_false = not(true_over(link));
                break;

            case 1:
                link._is_false = new Wire("false_" + link.name, this);
                if (ever_nan(link)) // if always nan
                {
                    link._is_false.set_prop(true, 0, 0, 0);
                }
                else
                {
                    and_not(link._is_false, not(true_over(link)), is_nan(link));
                }
                break;
            }

            return link._is_false;
        }

        #endregion

        #region Gen nodes

        public void set_min_if(Link @out, Wire out_man, Wire cond, Link in1)
        {
            if (out_man == null) // optimize for "if", but not used in do_if
            {
                mpx(@out.man, mod_true(cond), mod_wire(in1.man.s_min, in1.certain), mod_wire(in1.man));
            }
            else
            {
                mpx(out_man, mod_true(cond), mod_wire(in1.man.s_min, in1.certain), mod_wire(in1.man));
            }

            if (in1.exp != null)
            {
                // A fresh exponent wire is made whenever in1 has one, replacing any existing
                // @out.exp, and its constant side goes with the minimum mantissa.
                @out.exp = new Wire(@out.name + "_exp", this);
                // exp of smaller man must be chosen, it is same as in conditional_op() routine

                if (in1.man.s_min <= 0)
                {
                    // A minimum mantissa at or below zero takes exp.s_max, a positive one
                    // exp.s_min: s_min -4 picks exp.s_max, s_min 3 picks exp.s_min.
                    mpx(@out.exp, mod_true(cond), mod_wire(in1.exp.s_max, true), mod_wire(in1.exp));
                }
                else
                {
                    mpx(@out.exp, mod_true(cond), mod_wire(in1.exp.s_min, true), mod_wire(in1.exp));
                }
            }
        }


        public void set_max_if(Link @out, Wire out_man, Wire cond, Link in1)
        {
            if (out_man == null) // optimize for "if", but not used in do_if
            {
                // Same as set_min_if with s_max, but a null out_man is replaced by @out.man first
                // so one mpx call serves both cases.
                out_man = @out.man;
            }
            mpx(out_man, mod_true(cond), mod_wire(in1.man.s_max, in1.certain), mod_wire(in1.man));

            if (in1.exp != null)
            {
                @out.exp = new Wire(@out.name + "_exp", this);
                // exp of bigger man must be chosen, it is same as in conditional_op() routine

                if (in1.man.s_max >= 0)
                {
                    // A maximum mantissa at or above zero takes exp.s_max, a negative one
                    // exp.s_min: s_max 0 picks exp.s_max, s_max -2 picks exp.s_min.
                    mpx(@out.exp, mod_true(cond), mod_wire(in1.exp.s_max, true), mod_wire(in1.exp));
                }
                else
                {
                    mpx(@out.exp, mod_true(cond), mod_wire(in1.exp.s_min, true), mod_wire(in1.exp));
                }
            }
        }


        public void set_min(Link @out, Link in1)
        {
            // Unconditional form: @out.man is fixed to the constant in1.man.s_min through
            // set_prop, keeping in1's certain flag, and the exponent gets the matching constant by
            // the same rule as set_min_if.
            @out.man.set_prop(in1.certain, 0, 0, in1.man.s_min);
            if (in1.exp != null)
            {
                // exp of smaller man must be chosen, it is same as in conditional_op() routine
                @out.exp = new Wire(@out.name + "_exp", this);
                if (in1.man.s_min <= 0)
                {
                    @out.exp.set_prop(true, 0, 0, in1.exp.s_max);
                }
                else
                {
                    @out.exp.set_prop(true, 0, 0, in1.exp.s_min);
                }
            }
        }


        public void set_max(Link @out, Link in1)
        {
            // Fixes @out.man to the constant in1.man.s_max; the exponent follows the set_max_if
            // rule.
            @out.man.set_prop(in1.certain, 0, 0, in1.man.s_max);
            if (in1.exp != null)
            {
                // exp of bigger man must be chosen, it is same as in conditional_op() routine
                @out.exp = new Wire(@out.name + "_exp", this);
                if (in1.man.s_max >= 0)
                {
                    @out.exp.set_prop(true, 0, 0, in1.exp.s_max);
                }
                else
                {
                    @out.exp.set_prop(true, 0, 0, in1.exp.s_min);
                }
            }
        }

        #endregion Gen nodes

        #region Finishing Method
        /* method for finishing module description */
        /* this routine is called after dealing modules having this module */
        /* it means that this module has been made completely */

        public void finish()
        {
        }

        #endregion Finishing Method

        #region Accessors

        public string name
        {
            get
            {
                return _name;
            }
            set
            {
                _name = value;
            }
        }
 

        public int id
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }
 

        public string description
        {
            get
            {
                return _description;
            }
            set
            {
                _description = value;
            }
        }
 

        public List<WirePair> inports
        {
            get
            {
                return _inports;
            }
            set
            {
                _inports = value;
            }
        }
 

        public List<WirePair> outports
        {
            get
            {
                return _outports;
            }
            set
            {
                _outports = value;
            }
        }
 

        public List<Node> nodes
        {
            get
            {
                return _nodes;
            }
            set
            {
                _nodes = value;
            }
        }
 

        public List<Module> modules
        {
            get
            {
                return _modules;
            }
            set
            {
                _modules = value;
            }
        }
 

        /// <summary>
        /// The U1 marshalling attributes make these bool accessors cross an interop boundary as one
        /// byte.
        /// </summary>
        public bool users
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return _users;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                _users = value;
            }
        }
 

        public bool sync
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return _sync;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                _sync = value;
            }
        }
 

        public bool done
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return _done;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                _done = value;
            }
        }

        #endregion Accessors

    }
}
