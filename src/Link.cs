/*
 * Bundles the wires that describe one value in a circuit: a mantissa wire plus optional exponent,
 * overflow, underflow and nan wires, with a source Func and a list of destination Funcs. Name,
 * certainty, guaranteed bit count and error ratio have no storage of their own here; those
 * properties read and write the mantissa wire, so it must be set before any of them is used. copy,
 * copy_all and copy_prop carry range data over from another Link, creating a side wire only when
 * the source has one, and enough widens each wire to cover two inputs.
 */
using System;
using System.Collections.Generic;

namespace BELVIFEN {
    public class Link {
        // private region
        public bool _is_type;

        public Wire _man;      // mantissa part(value)
        public Wire _exp;      // exponent part(type)
        public Wire _of;       // overflow part(flag)
        public Wire _uf;       // underflow part(flag)
        public Wire _nan;      // nan(not a number)(flag)
        public Wire _over;     // too big number(flag)
        public Wire _zero;     // zero(flag)
        public Wire _non_zero; // non zero(flag)
        public Wire _true_over; // (if)(flag)
        public Wire _is_true;  // (if)(flag)
        public Wire _is_false; // (if)(flag)

        public Func _src;
        public List<Func> _dests;    // destinations

        public bool _specified;

        // constructor
        public Link(Wire man, Wire exp, Wire of, Wire uf, Wire nan) {
            // Keeps the given Wire references as they are, so these wire objects are shared with
            // the caller.
            _man = man;
            _exp = exp;
            _of = of;
            _uf = uf;
            _nan = nan;
            _dests = new List<Func>();
        }

        public Link(Link link, string name, Module module) {
            // The mantissa wire has to exist before copy runs, because copy writes name, certainty
            // and ranges into it.
            _man = new Wire(name, module);
            _dests = new List<Func>();
            this.copy(link);
            // copy replaced the name with the source link's name, so the requested name is set
            // again afterwards.
            this.name = name;
        }

        public Link(Var var) {
            _exp = null;
            _of = null;
            _uf = null;
            _is_type = false;
            // The wire gets a null module; certain is set only after the wire exists, because the
            // property writes into it.
            _man = new Wire(var.name, (Module)null);
            _dests = new List<Func>();
            this.certain = true;
        }

        public Link(string name, Module module) {
            _is_type = false;
            _exp = null;
            _of = null;
            _uf = null;
            _man = new Wire(name, module);
            _dests = new List<Func>();
        }
        //   public methods
        // copy
        public void copy_all(Link src) {
            // Name and certainty are set through properties because Wire.copy moves neither;
            // ranges, bias, delays and guaranteed bits come through man.copy.
            this.name = src.name;
            this.certain = src.certain;
            this.specified = src.specified;
            this.man.copy(src.man);
            if (src.exp != null) {
                if (this.exp == null) {
                    // A missing side wire is created as a certain wire named from the source name
                    // plus a suffix, in the source mantissa's module, then filled by Wire.copy; a
                    // side wire the source lacks is left untouched rather than cleared.
                    this.exp = new Wire(src.name + "_exp", true, src.man.module);
                }
                this.exp.copy(src.exp);
            }
            if (src.of != null) {
                if (this.of == null) {
                    this.of = new Wire(src.name + "_of", true, src.man.module);
                }
                this.of.copy(src.of);
            }
            if (src.uf != null) {
                if (this.uf == null) {
                    this.uf = new Wire(src.name + "_uf", true, src.man.module);
                }
                this.uf.copy(src.uf);
            }
            if (src.nan != null) {
                if (this.nan == null) {
                    this.nan = new Wire(src.name + "_nan", true, src.man.module);
                }
                this.nan.copy(src.nan);
            }
        }
        public void copy(Link src) {
            // Takes the source's name and certainty by property, since Wire.copy copies neither;
            // everything else on the mantissa comes from man.copy.
            this.name = src.name;
            this.certain = src.certain;
            this.specified = src.specified;
            this.man.copy(src.man);
            // Each optional wire is created on demand when the source has one; otherwise this
            // link's wire stays as it was.
            if (src.exp != null) {
                if (this.exp == null) {
                    this.exp = new Wire(src.name + "_exp", true, src.man.module);
                }
                this.exp.copy(src.exp);
            }
            if (src.of != null) {
                if (this.of == null) {
                    this.of = new Wire(src.name + "_of", true, src.man.module);
                }
                this.of.copy(src.of);
            }
            if (src.uf != null) {
                if (this.uf == null) {
                    this.uf = new Wire(src.name + "_uf", true, src.man.module);
                }
                this.uf.copy(src.uf);
            }
            if (src.nan != null) {
                if (this.nan == null) {
                    this.nan = new Wire(src.name + "_nan", true, src.man.module);
                }
                this.nan.copy(src.nan);
            }
        }
        public void copy_prop(Link src) {
            // Keeps this link's own name and names any new side wires after it, so only properties
            // and ranges come across from the source.
            this.certain = src.certain;
            this.guaranteed_bits = src.guaranteed_bits;
            this.specified = src.specified;
            this.man.copy(src.man);
            if (src.exp != null) {
                if (this.exp == null) {
                    this.exp = new Wire(this.name + "_exp", true, src.man.module);
                }
                this.exp.copy(src.exp);
            }
            if (src.of != null) {
                if (this.of == null) {
                    this.of = new Wire(this.name + "_of", true, src.man.module);
                }
                this.of.copy(src.of);
            }
            if (src.uf != null) {
                if (this.uf == null) {
                    this.uf = new Wire(this.name + "_uf", true, src.man.module);
                }
                this.uf.copy(src.uf);
            }
            if (src.nan != null) {
                if (this.nan == null) {
                    this.nan = new Wire(this.name + "_nan", true, src.man.module);
                }
                this.nan.copy(src.nan);
            }
        }

        // merge info
        public void enough(Link in1, Link in2) {
            // With both inputs present, Wire.enough spans the lower biased minimum to the higher
            // biased maximum with zero bias; for example, mantissas (0~3)+2 and (-1~1)+0 give
            // (-1~5)+0.
            this.man.enough(in1.man, in2.man);
            // A side wire is created whenever either input has one; Wire.enough then takes the
            // present input's range and bias if the other is null.
            if (in1.exp != null || in2.exp != null) {
                if (this.exp == null) {
                    this.exp = new Wire(this.name + "_exp", true, this.man.module);
                }
                this.exp.enough(in1.exp, in2.exp);
            }
            if (in1.of != null || in2.of != null) {
                if (this.of == null) {
                    this.of = new Wire(this.name + "_of", true, this.man.module);
                }
                this.of.enough(in1.of, in2.of);
            }
            if (in1.uf != null || in2.uf != null) {
                if (this.uf == null) {
                    this.uf = new Wire(this.name + "_uf", true, this.man.module);
                }
                this.uf.enough(in1.uf, in2.uf);
            }
            if (in1.nan != null || in2.nan != null) {
                if (this.nan == null) {
                    this.nan = new Wire(this.name + "_nan", true, this.man.module);
                }
                this.nan.enough(in1.nan, in2.nan);
            }
        }
        // query
        public bool _is_const() {
            // True only when the mantissa and every present optional wire report zero width;
            // absent wires count as constant, and bias is not checked, so a nonzero constant still
            // qualifies.
            bool ret;
            if (this.man.width != 0) {
                ret = false;
            }
            else if (this.exp != null && this.exp.width != 0) {
                ret = false;
            }
            else if (this.of != null && this.of.width != 0) {
                ret = false;
            }
            else if (this.uf != null && this.uf.width != 0) {
                ret = false;
            }
            else if (this.nan != null && this.nan.width != 0) {
                ret = false;
            }
            else {
                ret = true;
            }
            return ret;
        }
        // reporting
        public override string ToString() {
            // Produces the name, a certainty tag, the mantissa as [bias + (minimum ~ maximum)],
            // the exponent in the same form when present, then tags for any present of, uf and
            // nan; a certain link a with 4 guaranteed bits and range 0..15 reads a(c:4): [0 + (0 ~
            // 15)].
            string ret = "";
            string self_of = null;
            string self_exp = null;
            if (this == null) {
                ret = "nullptr";
            }
            else {
                ret = name;
                if (certain) {
                    ret += string.Format("(c:{0})", guaranteed_bits);
                }
                else {
                    ret += "(unc)";
                }
                ret += ": ";
                self_of = "[{0} + ({1} ~ {2})]";
                ret += string.Format(self_of, this.man.bias, this.man.minimum, this.man.maximum);
                if (this.exp != null) {
                    self_exp = "[{0} + ({1} ~ {2})]";
                    ret += string.Format(self_exp, this.exp.bias, this.exp.minimum, this.exp.maximum);
                }
                if (this.of != null) { ret += ", of"; }
                if (this.uf != null) { ret += ", uf"; }
                if (this.nan != null) { ret += ", nan"; }
            }
            return ret;
        }

        // public properties
        public string name {
            // Returns placeholder text instead of throwing when the mantissa wire or its name is
            // null; the setter writes straight to the mantissa wire's name.
            get {
                string ret;
                if (this == null) { ret ="this:null"; }
                else if (this._man == null) { ret ="man:null"; }
                else if (this._man.name == null) { ret ="man->name:null"; }
                else { ret = this._man.name; }
                return ret;
            }
            set { this._man.name = value; }
        }
        /// <summary>
        /// Held on the mantissa wire only; the optional wires keep their own certainty.
        /// </summary>
        public bool certain {
            get {
                bool ret = this._man.certain;
                return ret;
            }
            set { this._man.certain = value; }
        }
        public bool is_type {
            get { bool ret = this._is_type; return ret; }
            set { this._is_type = value; }
        }
        public bool is_const {
            get {
                bool ret = this._is_const();
                return ret;
            }
        }
        public Wire man {
            get {
                Wire ret = _man;
                return ret;
            }
            set { _man = value; }
        }
        public Wire exp {
            get {
                Wire ret = _exp;
                return ret;
            }
            set { _exp = value; }
        }
        public Wire of {
            get {
                Wire ret = _of;
                return ret;
            }
            set { _of = value; }
        }
        public Wire uf {
            get {
                Wire ret = _uf;
                return ret;
            }
            set { _uf = value; }
        }
        public Wire nan {
            get {
                Wire ret = _nan;
                return ret;
            }
            set { _nan = value; }
        }
        public Func src {
            get {
                Func ret = _src;
                return ret;
            }
            set { _src = value; }
        }
        public List<Func> dests {
            get {
                List<Func> ret = _dests;
                return ret;
            }
            set { _dests = value; }
        }
        public bool specified {
            get {
                bool ret = _specified;
                return ret;
            }
            set { _specified = value; }
        }
        /// <summary>
        /// guaranteed_bits and error_ratio are likewise kept on the mantissa wire.
        /// </summary>
        public int guaranteed_bits {
            get { int ret = _man.guaranteed_bits; return ret; }
            set { _man.guaranteed_bits = value; }
        }
        public double error_ratio {
            get { double ret = _man.error_ratio; return ret; }
            set { _man.error_ratio = value; }
        }
    }
}
