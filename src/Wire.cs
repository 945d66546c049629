/*
 * Models one circuit signal as an integer range, minimum to maximum, plus a separate bias,
 * together with certainty and error data, timing figures and simulation values. Width and
 * signedness come from Uty helpers, and many derived values add bias to the raw bounds first, so
 * s_min and s_max give the actual span. Outports hold WirePair links whose ends are kept in step:
 * trans_delay and trans_value push delays or values to the opposite end and recurse from there.
 * Static helpers accept null wires and return 0 or false, and eq treats null like a constant zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BELVIFEN {
    public class Wire {
        // name
        public string name = null;

        // range(minimum ~ maximum)+ bias
        public Int64 bias;              // add itself after clock
        public Int64 minimum;           // asm minimum
        public Int64 maximum;           // asm maximum
        /// <summary>
        /// Every constructor starts from and to at minimum and maximum.
        /// </summary>
        public Int64 from;              // specified minimum
        public Int64 to;                // specified maximum
        public Int64 step;              // step size(when it is variable)
        public bool check_cond_set;     // flag to specify check_cond MINEND with a val

        /// <summary>
        /// Also fixes the starting error_ratio in the constructors: 0 when certain, 1 when not.
        /// </summary>
        public bool certain;          // not uncertain(unc) = not error
        public int guaranteed_bits = 0;     // guaranteed bits
        public double error_ratio = 0;      // error ratio
        public Wire base_wire = null;   // base wire for error analysis
        public bool is_type = false;     // wire represents type

        public bool is_tmp;           // flag of internal wire
        public int tim_gen;               // generation of timing variable

        // debug
        // status of wire to do spice-simulation
        public bool active = false;
        // temporal
        public Int64 in_value;               // simulation value(before clock processing)
        /// <summary>
        /// value reads reg_value when registered is true and in_value otherwise; clock copies
        /// in_value into reg_value.
        /// </summary>
        public Int64 reg_value;              // simulation value(after clock processing)

        // module
        public Module module;

        // structure of circuit
        // nodes
        public Node src = null;              // src of this wire(logical src from perspective of external)
        public WirePair inport = null;       // inport
        public List<ModWire> dests;         // dest node list
        // ports
        public List<WirePair> outports;     // outport list

        // timing
        public bool registered = false;
        public bool done;
        public bool used = false;       // used to be input or state of other component
        public int clock_delay;         // +delay by clock (cnt_clock, register)
        public double logic_delay;      // +delay of logic circuit

        // spice description
        public Wire delaied_wire = null;     // delayied wire from this wire
        public bool specified;                // wire specification has been done

        public Wire not;
        public Wire neg;
        public Wire sgn;             // [ifneg]
        public Wire zero;            // just for func
        public Wire unsig;           // [ifneg]
        public Wire simple;          // [abs][sign][ifneg]
        public Wire abs;
        public Wire is_true;         // [if, is_false, is_true][cond]
        public Wire is_zero;         // [is_zero]
        // constructor
        // with specification of minimum and maximum
        public Wire(string name, bool certain,
                    Int64 minimum, Int64 maximum,
                    Int64 bias, Module module) {
            this.name = name;
            this.bias = bias;
            this.minimum = minimum; this.maximum = maximum;
            this.from = minimum; this.to = maximum;
            this.step = 1;
            this.certain = certain;
            this.tim_gen = 0;
            this.active = false;
            this.module = module;
            this.dests = new List<ModWire>();
            this.outports = new List<WirePair>();
            this.base_wire = this;
            this.error_ratio = (certain == true) ? 0 : 1;
            // swidth reads minimum, maximum and bias, so this line must stay after they are
            // assigned; the other constructors start guaranteed_bits at 0.
            this.guaranteed_bits = swidth;
        }

        // with specification of certainty
        public Wire(string name, bool certain, Module module) {
            // Range and bias start at zero; only certainty is chosen by the caller.
            this.name = name;
            this.bias = 0;
            this.minimum = 0; this.maximum = 0;
            this.from = minimum; this.to = maximum;
            this.step = 1;
            this.certain = certain;
            this.tim_gen = 0;
            this.active = false;
            this.module = module;
            this.dests = new List<ModWire>();
            this.outports = new List<WirePair>();
            this.base_wire = this;
            this.error_ratio = (certain == true) ? 0 : 1;
            this.guaranteed_bits = 0;
        }

        // general wire
        public Wire(string name, Module module) {
            // Same zeroed start as the previous constructor, but the wire is certain and is_type
            // is set false.
            this.name = name;
            this.bias = 0;
            this.minimum = 0; this.maximum = 0;
            this.from = minimum; this.to = maximum;
            this.step = 1;
            this.certain = true;
            this.is_type = false;
            this.tim_gen = 0;
            this.active = false;
            this.module = module;
            this.dests = new List<ModWire>();
            this.outports = new List<WirePair>();
            this.base_wire = this;
            this.error_ratio = 0;
            this.guaranteed_bits = 0;
        }

        /// <summary>
        /// Treats a null wire and a wire with zero width and zero bias alike as constant zero: two
        /// such inputs are equal, and one such against anything else is not. Past that, a nonzero
        /// width on either side gives false even for identical ranges, so only two width-0 wires
        /// compare by bias; const 3 against const 3 gives true.
        /// </summary>
        public static bool eq(Wire in1, Wire in2) {
            bool ret;
            if ((in1 == null || (in1.width == 0 && in1.bias == 0)) &&
                   (in2 == null || (in2.width == 0 && in2.bias == 0))) {
                ret = true;
            }
            else if (in1 == null || (in1.width == 0 && in1.bias == 0) ||
                        (in2 == null || (in2.width == 0 && in2.bias == 0))) {
                ret = false;
            }
            else if (in1.width != 0 || in2.width != 0) {
                ret = false;
            }
            else {
                if (in1.bias == in2.bias) {
                    ret = true;
                }
                else {
                    ret = false;
                }
            }
            return ret;
        }
        // public methods
        //   output wire description
        public override string ToString() {
            string self = null;
            string self_bias = null;
            string s = null;

            // A wire of width 0 or less prints as name = const(bias); otherwise it prints the
            // name, Uty.vect_str(width), the range, and a bias term only when bias is nonzero; a
            // wire flagged done also gets (done).
            s = (done == true) ? "(done)" : "";
            if (width <= 0) {
                self = string.Format("{0} = const({1}) {2}",
                                        name, bias, s);
            }
            else {
                self_bias = ((bias != 0) ? string.Format(" + bias({0})", bias) : "");
                self = string.Format("{0}{1} = range({2}~{3}){4} {5}",
                                        name, Uty.vect_str(width),
                                        minimum, maximum, self_bias, s);
            }
            return self;
        }
        /// <summary>
        /// Turns the wire into a 0..1 flag range with zero bias and returns it, so the call can be
        /// chained after construction.
        /// </summary>
        public Wire init_flag() {
            bias = 0;
            minimum = 0;
            maximum = 1;
            return this;
        }

        /// <summary>
        /// Copies range, bias, specification bounds, step, guaranteed bits and delays, but not
        /// name, certainty, module or connections; a null source zeroes range, bias and delays and
        /// marks the wire specified, leaving the other fields as they were.
        /// </summary>
        public void copy(Wire src) {
            if (src != null) {
                minimum = src.minimum; maximum = src.maximum; bias = src.bias;
                guaranteed_bits = src.guaranteed_bits;
                from = src.from; to = src.to; step = src.step;
                check_cond_set = src.check_cond_set;
                logic_delay = src.logic_delay;
                clock_delay = src.clock_delay;
                specified = src.specified;
            }
            else {
                minimum = 0; maximum = 0; bias = 0;
                logic_delay = 0;
                clock_delay = 0;
                specified = true;
            }
        }
        /// <summary>
        /// If one input is null, the other's minimum, maximum and bias are copied unchanged, with
        /// the bias kept separate; with both present the bias is folded in, so (4~6)+0 and (0~1)-3
        /// become (-3~6) with bias 0.
        /// </summary>
        public void enough(Wire in1, Wire in2) {
            if (in1 == null && in2 == null) {
                minimum = 0; maximum = 0; bias = 0;
            }
            else if (in1 == null) {
                minimum = in2.minimum;
                maximum = in2.maximum;
                bias = in2.bias;
            }
            else if (in2 == null) {
                minimum = in1.minimum;
                maximum = in1.maximum;
                bias = in1.bias;
            }
            else {
                minimum = ((in1.minimum + in1.bias < in2.minimum + in2.bias) ?
                                in1.minimum + in1.bias : in2.minimum + in2.bias);
                maximum = ((in1.maximum + in1.bias > in2.maximum + in2.bias) ?
                                in1.maximum + in1.bias : in2.maximum + in2.bias);
                bias = 0;
            }
        }
        /// <summary>
        /// Unlike enough, folds the bias into the range even when only one input is present, so
        /// each merged result has zero bias: a lone (0~3)+2 becomes (2~5)+0.
        /// </summary>
        public void s_enough(Wire in1, Wire in2, IndentedList list) {
            if (this == null) {
                list.Add("*** error(s_enough): this is nullptr");
            }
            else if (in1 == null && in2 == null) {
                minimum = 0; maximum = 0; bias = 0;
            }
            else if (in1 == null && in2 != null) {
                minimum = in2.minimum + in2.bias;
                maximum = in2.maximum + in2.bias;
                bias = 0;
            }
            else if (in1 != null && in2 == null) {
                minimum = in1.minimum + in1.bias;
                maximum = in1.maximum + in1.bias;
                bias = 0;
            }
            else if (in1 != null && in2 != null) {
                minimum = ((in1.minimum + in1.bias < in2.minimum + in2.bias) ?
                                in1.minimum + in1.bias : in2.minimum + in2.bias);
                maximum = ((in1.maximum + in1.bias > in2.maximum + in2.bias) ?
                                in1.maximum + in1.bias : in2.maximum + in2.bias);
                bias = 0;
            }
            else {
                list.Add(string.Format("*** error(s_enough): in1({0}), in2({1})",
                                        (in1 != null),
                                        (in2 != null)));
            }
        }

        /// <summary>
        /// Takes the larger magnitude of the biased maximum and biased minimum and passes it to
        /// Uty.log2; for range (-9~5) with bias 0 the value passed is 9.
        /// </summary>
        public int sig_width() {
            Int64 res_in1; res_in1 = maximum + bias;
            Int64 res_in2; res_in2 = minimum + bias;
            Int64 max; max = (Int64)((res_in1 >= 0 ? res_in1 : -res_in1) >
                           (res_in2 >= 0 ? res_in2 : -res_in2) ? (res_in1 >= 0 ? res_in1 : -res_in1) :
                                                        (res_in2 >= 0 ? res_in2 : -res_in2));
            int ret = Uty.log2(max);
            return ret;
        }
        //   delay estimation
        public void trans_delay() {
            // For each outport pair where this wire is one end, copies the logic and clock delay
            // to the other end, marks it done and recurses from it, so a delay spreads along
            // chains of paired wires; pairs not touching this wire are skipped.
            WirePair p = null;
            foreach (WirePair pair in outports) {
                p = pair;
                if (p.external == this && p.local != null) {
                    p.local.logic_delay = this.logic_delay;
                    p.local.clock_delay = this.clock_delay;
                    p.local.done = true;
                    p.local.trans_delay();
                }
                else if (p.local == this && p.external != null) {
                    p.external.logic_delay = this.logic_delay;
                    p.external.clock_delay = this.clock_delay;
                    p.external.done = true;
                    p.external.trans_delay();
                }
            }
        }

        //   logic value simulation
        public void trans_value() {
            // transfer simulation value to the dest(to the active_dest)
            WirePair p = null;
            // Same walk as trans_delay, but for the simulation value: the partner receives
            // this.value, which is reg_value for a registered wire.
            foreach (WirePair pair in outports) {
                p = pair;
                if (p.external == this && p.local != null) {
                    p.local.value = this.value;
                    p.local.done = true;
                    p.local.trans_value();
                }
                else if (p.local == this && p.external != null) {
                    p.external.value = this.value;
                    p.external.done = true;
                    p.external.trans_value();
                }
            }
        }
        //   timing action && structure
        public void clock() {
            // Latches in_value into reg_value before propagating, so partners see the latched
            // value when registered is true.
            reg_value = in_value;
            this.trans_value();
        }

        //   misc.
        public static bool valid(Wire wire) {
            // False for null and for a constant-zero wire, true otherwise.
            bool ret; ret = ((wire != null && !wire.const0) ? true : false);
            return ret;
        }

        public static Int64 wire_min(Wire wire) {
            return ((wire != null) ? wire.minimum : 0);
        }
        public static Int64 wire_min(Wire wire, int ex_right) {
            return wire_min(wire, 0, ex_right);
        }
        /// <summary>
        /// Scales the minimum with Uty.ex_val using ex_right; when ex_left is negative and sd
        /// holds, the result is raised to at least -Uty.exp2(ext - 1), where ext = width + ex_left
        /// + ex_right. Unsigned wires are not clamped here, unlike in wire_max.
        /// </summary>
        public static Int64 wire_min(Wire wire, int ex_left, int ex_right) {
            Int64 ret; Int64 res; Int64 min_of_res;
            if (wire != null) {
                res = Uty.ex_val(wire.minimum, ex_right, wire.module);
                if (ex_left < 0) {
                    if (wire.sd) {
                        int ext; ext = wire.width + ex_left + ex_right;
                        min_of_res = -Uty.exp2(ext - 1);
                        if (res < min_of_res) {
                            res = min_of_res;
                        }
                    }
                }
                ret = res;
            }
            else {
                ret = 0;
            }
            return ret;
        }
        public static Int64 wire_max(Wire wire) {
            return ((wire != null) ? wire.maximum : (Int64)0);
        }
        public static Int64 wire_max(Wire wire, int ex_right) {
            return wire_max(wire, 0, ex_right);
        }
        /// <summary>
        /// Maximum clamped as in wire_min, but the limit is 2^(ext-1)-1 when sd and 2^ext-1
        /// otherwise. For ext=4 that gives 7 or 15.
        /// </summary>
        public static Int64 wire_max(Wire wire, int ex_left, int ex_right) {
            Int64 ret; Int64 res; Int64 max_of_res;
            if (wire != null) {
                // Only ex_right is passed to Uty.ex_val; ex_left only decides whether the limit
                // applies.
                res = Uty.ex_val(wire.maximum, ex_right, wire.module);
                if (ex_left < 0) {
                    int ext; ext = wire.width + ex_left + ex_right;
                    max_of_res = Uty.exp2(wire.sd ? ext - 1 : ext) - 1;
                    if (res > max_of_res) {
                        res = max_of_res;
                    }
                }
                ret = res;
            }
            else {
                ret = 0;
            }
            return ret;
        }

        public static Int64 wire_bias(Wire wire, int ex_right) {
            return wire_bias(wire, 0, ex_right);
        }
        /// <summary>
        /// ex_left is not used; the bias is only passed through Uty.ex_val with ex_right.
        /// </summary>
        public static Int64 wire_bias(Wire wire, int ex_left, int ex_right) {
            return ((wire != null) ? Uty.ex_val(wire.bias, ex_right, wire.module) : 0);
        }
        /// <summary>
        /// Returns the raw bias with no Uty.ex_val step, or 0 for a null wire.
        /// </summary>
        public static Int64 wrie_bias(Wire wire) {
            return ((wire != null) ? wire.bias : (Int64)0);
        }
        // 
        //  functions for properties
        //
        public int get_sig_bits_func() {
            // One bit less than width when sd holds.
            int ret; ret = ((sd) ? width - 1 : width);
            return ret;
        }
        /// <summary>
        /// Sets the range from bits = Uty.exp2(sig_bits + 1) and leaves bias untouched: signed
        /// gives bits/2 - 1 down to -bits/2, unsigned gives bits - 1 down to 0, so bits of 16 give
        /// 7 to -8 or 15 to 0. The sd argument decides, not the wire's own sd.
        /// </summary>
        public void set_sig_bits_func(int sig_bits, bool sd) {
            Int64 bits; bits = Uty.exp2(sig_bits + 1);
            if (sd) {
                maximum = bits / 2 - 1;
                minimum = -(bits / 2);
            }
            else {
                maximum = bits - 1;
                minimum = 0;
            }
        }

        //  misc.
        public void let_value(Int64 value) {
            // Wraps value into the span for the current width by adding or subtracting bits =
            // Uty.exp2(width) until it fits; with bits 16, a signed 9 becomes -7 and an unsigned
            // 20 becomes 4. Storing through value also propagates it.
            Int64 bits; Int64 vmax; Int64 vmin;
            bits = Uty.exp2(width);
            if (sd) {
                vmax = bits / 2 - 1;
                vmin = -(bits / 2);
            }
            else {
                vmax = bits - 1;
                vmin = 0;
            }
            for (; value > vmax; ) { value -= bits; }
            for (; value < vmin; ) { value += bits; }
            this.value = value;
        }
        public void clear() {
            minimum = 0; maximum = 0; bias = 0;
        }
        public void set_prop(bool certain, Int64 minimum, Int64 maximum, Int64 bias) {
            this.certain = certain;
            this.minimum = minimum;
            this.maximum = maximum;
            this.bias = bias;
        }
        /// <summary>
        /// Leaves certainty unchanged.
        /// </summary>
        public void set_prop(Int64 minimum, Int64 maximum, Int64 bias) {
            this.minimum = minimum;
            this.maximum = maximum;
            this.bias = bias;
        }
        // 
        //  operator to access inside
        // 
        public ModWire msb() {
            // Creates a ModWire from this wire, 0, 1 - width and the module; for width 8 the third
            // argument is -7.
            return new ModWire(this, 0, 1 - width, module);
        }
        // properties
        public string abs_name {
            get {
                string ret;
                // When tim_gen is nonzero, drops the text from the last underscore, so x_3 gives
                // x; if the last underscore is missing or is the first character, a marker is
                // appended instead.
                if (tim_gen != 0) {
                    int pos = name.LastIndexOf("_");
                    ret = ((pos > 0) ? name.Substring(0, pos) : name + "/*?a_n?*/");
                }
                else {
                    ret = name;
                }
                return ret;
            }
        }
        /// <summary>
        /// Writes (minimum~maximum), then the bias with its sign when nonzero, then e for an
        /// uncertain wire; minimum 0, maximum 7, bias -2 and uncertain give (0~7)-2e.
        /// </summary>
        public string range_str {
            get {
                string self_bias = null;
                if (bias > 0) {
                    self_bias = string.Format("+{0}", bias);
                }
                else if (bias < 0) {
                    self_bias = string.Format("-{0}", -bias);
                }
                else {
                    self_bias = "";
                }
                string ret = string.Format("({0}~{1}){2}{3}",
                        minimum, maximum, self_bias, certain ? "" : "e");
                return ret;
            }
        }

        public bool sd {
            get {
                bool ret = Uty.sd(this);
                return ret;
            }
        }
        public bool ssd {
            get {
                // True when the biased minimum is below zero, whereas sd defers to Uty.sd.
                bool ret = ((minimum + bias < 0) ? true : false);
                return ret;
            }
        }
        public bool le0 {
            get {
                // Looks at maximum alone, without bias.
                bool ret; ret = ((maximum <= 0) ? true : false);
                return ret;
            }
        }
        public int width {
            get {
                int ret; ret = Uty.width(this);
                return ret;
            }
        }
        public int swidth {
            get {
                // Uses the biased bounds, while width passes the whole wire to Uty.width.
                int ret; ret = Uty.width(minimum + bias, maximum + bias);
                return ret;
            }
        }
        public int ewidth {
            get {
                int ret; int l = swidth;
                // Drops one bit when the biased minimum is negative.
                ret = l - ((ssd) ? 1 : 0);
                return ret;
            }
        }
        public int awidth {
            get {
                // Width from 0 up to the larger magnitude of s_max and s_min; s_max 5 and s_min -9
                // give Uty.width(0, 9).
                int ret; Int64 vmax; Int64 vmin; Int64 tmp;
                vmax = ((s_max >= 0) ? s_max : -s_max);
                vmin = ((s_min >= 0) ? s_min : -s_min);
                tmp = (vmax > vmin ? (s_max >= 0 ? s_max : -s_max) : (s_min >= 0 ? s_min : -s_min));
                ret = Uty.width(0, tmp);
                return ret;
            }
        }
        public Int64 s_max {
            get {
                Int64 ret; ret = maximum + bias;
                return ret;
            }
        }
        public Int64 s_min {
            get {
                Int64 ret; ret = minimum + bias;
                return ret;
            }
        }
        public int sig_bits {
            get {
                int ret; ret = get_sig_bits_func();
                return ret;
            }
        }
        public Int64 value {
            get {
                Int64 ret; ret = ((registered) ? reg_value : in_value);
                return ret;
            }
            // Stores into in_value and pushes the value to paired wires at once; reg_value changes
            // only in clock.
            set {
                in_value = value;
                trans_value();
            }
        }
        public bool const0 {
            get {
                // Zero width and zero bias; const1 and ever both test zero width with nonzero
                // bias, and never gives the same result as const0.
                bool ret; ret = ((width == 0 && bias == 0) ? true : false);
                return ret;
            }
        }
        public bool const1 {
            get {
                bool ret; ret = ((width == 0 && bias != 0) ? true : false);
                return ret;
            }
        }
        public bool ever {
            get {
                bool ret; ret = ((width == 0 && bias != 0) ? true : false);
                return ret;
            }
        }
        public bool never {
            get {
                bool ret; ret = ((width == 0 && bias == 0) ? true : false);
                return ret;
            }
        }
        public bool variable {
            get {
                // True for any nonzero width reported by Uty.width.
                bool ret; ret = ((width == 0) ? false : true);
                return ret;
            }
        }
    }
}
