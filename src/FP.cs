/*
 * Models the operations of a generated hardware netlist and prints them as Verilog-style
 * expressions. FPWire pairs either a Wire or a constant with a sign flag. ModWires collects
 * operands and folds them into a balanced tree of two-input adds built through a Module. Node
 * links a result wire to its operator code and operand list, and renders the right-hand side with
 * eq_str. The static classes give other names to Node's operator codes.
 */
using System.Collections.Generic;
using System.Linq;

namespace BELVIFEN {
    public class FPWire {
        public Wire wire;
        public int fp;
        public bool neg;
        public long value;

        /// <summary>
        /// Constant form: no wire is attached and fp is 0, so only value and neg carry meaning.
        /// </summary>
        public FPWire(long value, bool neg) {
            this.wire = null;
            this.fp = 0;
            this.neg = neg;
            this.value = value;
        }

        /// <summary>
        /// Wire form: value stays 0 and the wire supplies the signal.
        /// </summary>
        public FPWire(Wire wire, int fp, bool neg) {
            this.wire = wire;
            this.fp = fp;
            this.neg = neg;
            this.value = 0;
        }

        public void invert_neg() {
            this.neg = (! this.neg);
        }

        /// <summary>
        /// Copies only the sign flag; wire, fp and value are left as they are.
        /// </summary>
        public void copy_negnot(FPWire src) {
            this.neg = src.neg;
        }

        /// <summary>
        /// Reads and writes the flag on the attached wire, so it needs the wire-based constructor.
        /// </summary>
        public bool certain {
            get { return wire.certain; }
            set { wire.certain = value; }
        }

    }

    public class ModWires {
        public List<ModWire> mod_wires;
        public ModWires() {
            this.mod_wires = new List<ModWire>();
        }
        public void Add(ModWire mod_wire) {
            this.mod_wires.Add(mod_wire);
        }
        /// <summary>
        /// Sums all collected operands as a tree of two-input adds, which keeps the depth near log2
        /// of the count. Returns null when nothing was added. With 5 operands, the first pass gives
        /// add(0,1), add(2,3) and let(4). The next gives add(t0,t1) plus t2 unchanged, and the last
        /// gives one add.
        /// </summary>
        public Wire Total(Module module) {
            if (this.mod_wires.Count == 0) {
                return null;
            }

            var tmps = new List<Wire>(); {
                var i = 0;
                // The first pass works on the ModWires themselves, so an odd leftover still goes
                // through module.let and yields a Wire like the others.
                for (; i < this.mod_wires.Count; i+=2) {
                    if (i == this.mod_wires.Count-1) {
                        tmps.Add(module.let("", this.mod_wires[i]));
                    }
                    else {
                        tmps.Add(module.add("", this.mod_wires[i], this.mod_wires[i+1]));
                    }
                }
            }
            var nexts = new List<Wire>();
            // Later passes hold plain Wires, so each one is wrapped with module.mod_wire before it
            // goes back into module.add. An odd leftover is carried to the next pass unchanged.
            while (tmps.Count() > 1) {
                nexts.Clear();
                var i = 0;
                for (; i < tmps.Count; i+=2) {
                    if (i == tmps.Count-1) {
                        nexts.Add(tmps[i]);
                    } else {
                        nexts.Add(module.add("", module.mod_wire(tmps[i]), module.mod_wire(tmps[i+1])));
                    }
                }
                // tmps is refilled from nexts rather than aliased to it, because nexts is cleared
                // at the start of the next pass.
                tmps.Clear();
                foreach (var tmp in nexts) {
                    tmps.Add(tmp);
                }
            }
            return tmps[0];
        }
    }

    public class Node {
        // operation codes (ope); eq_str switches on ope - 1
        public const int OLD = 0, LET = 1, ADD = 2, SUB = 3, MUL = 4, AND = 5, OR = 6, XOR = 7, MPX = 8, CONCAT = 9;

        private Wire _left_wire;
        private int _ope;
        private List<ModWire> _right_wires;
        private string _msg = null;
        private string _rem = null;
        private bool _done = false;
        private int _clock_delay = 0;
        private double _logic_delay = 0.0;
        private bool _erase = false;

        /// <summary>
        /// Every constructor registers the node as the driver (src) of its left wire, when one is
        /// given.
        /// </summary>
        public Node(Wire left_wire, int ope, double logic_delay, List<ModWire> right_wires) {
            _left_wire = left_wire;
            _ope = ope;
            _right_wires = right_wires;
            _clock_delay = 0;
            _logic_delay = logic_delay;
            if (left_wire != null) {
                _left_wire.src = this;
            }
        }

        /// <summary>
        /// logic_delay is not set here and keeps its 0.0 default.
        /// </summary>
        public Node(Wire left_wire, int ope, List<ModWire> right_wires) {
            _left_wire = left_wire;
            _ope = ope;
            _right_wires = right_wires;
            _clock_delay = 0;
            if (left_wire != null) {
                _left_wire.src = this;
            }
        }

        public Node(Wire left_wire, int ope) {
            _left_wire = left_wire;
            _ope = ope;
            _clock_delay = 0;
            _right_wires = new List<ModWire>();
            if (left_wire != null) {
                _left_wire.src = this;
            }
        }

        public string eq_str() {
            return eq_str(-1, false, null, null);
        }

        /// <summary>
        /// Builds a format pattern per operator, checks that the operand count matches, then fills
        /// slots {0} to {2} from each operand's vlog_str. Errors come back as strings rather than
        /// exceptions. Doubled braces are string.Format escapes, so "{{{0}, {1}}}" with a and b
        /// yields "{a, b}".
        /// </summary>
        public string eq_str(int width, bool sd, Eiviron eiviron, IndentedList list) {
            string code_str = null;
            string ret_str;
            ModWire right_mod_wire = null;
            ModWire right_mod_wire1 = null;
            ModWire right_mod_wire2 = null;

            int right_num;
            if (this == null) {
                return "error";
            }
            int rncl; //// number of cl of right-side
            int right_width;
            int right_width1 = 0;

            right_num = right_wires.Count;
            // Operand slots that do not exist stay null, and the count check below stops them from
            // being formatted.
            right_mod_wire = (0 < right_num)? ModWire.dup(right_wires[0]) : null;
            right_mod_wire1 = (1 < right_num)? ModWire.dup(right_wires[1]) : null;
            right_mod_wire2 = (2 < right_num)? ModWire.dup(right_wires[2]) : null;

            bool mod_neg = false;

            // The $signed wrapping for multiplication happens only when sd is set and the
            // environment asks for reduce_let.
            bool reduce_let = (sd && eiviron != null && eiviron.reduce_let);
            bool right_sign0 = ((0 < right_num) && right_mod_wire.is_need_signed());
            bool right_sign1 = ((1 < right_num) && right_mod_wire1.is_need_signed());

            /********* situation dependent code generation *********/

            switch (this.ope - 1) {
            case 0: //// let
            {
                code_str = "{0}";
                right_width = width;
                rncl = 1;
            }
            break;
            case 1:
            // A negated second operand turns a + b into a - b, and mod_neg tells vlog_str to print
            // that operand without its negation. A constant such as -3 takes the next branch: it
            // goes through invert_value and the text becomes a subtraction.
            if (right_mod_wire1 != null && right_mod_wire1.neg) {
                code_str = "{0} - {1}"; //// +- 1
                mod_neg = true;
            }
            else if (right_mod_wire1 != null && right_mod_wire1.wire == null && right_mod_wire1.value < 0) {
                code_str = "{0} - {1}"; //// +- 2
                right_mod_wire1.invert_value();
            }
            else {
                code_str = "{0} + {1}"; //// +- 3
            }

            right_width = width;
            right_width1 = width;

            rncl = 2;
            break;

            case 2:
            // Mirror of the add case: a negated or negative-constant second operand turns
            // subtraction into addition.
            if (right_mod_wire1 != null && right_mod_wire1.neg) {
                code_str = "{0} + {1}"; //// +- 4
                mod_neg = true;
            }
            else if (right_mod_wire1 != null && right_mod_wire1.wire == null && right_mod_wire1.value < 0) {
                code_str = "{0} + {1}"; //// +- 5
                right_mod_wire1.invert_value();
            }
            else {
                code_str = "{0} - {1}"; //// +- 6
            }

            right_width = width;
            right_width1 = width;

            rncl = 2;
            break;
            case 3:
            // Each operand that needs a sign is widened with a leading 1'b0 inside $signed, so the
            // operand gains a zero top bit before it is treated as signed. Both operands get -1
            // rather than the node width.
            if (reduce_let && right_sign0 && right_sign1) {
                code_str = "$signed({{1'b0, {0}}}) * $signed({{1'b0, {1}}})"; //// *1
            }
            else if (reduce_let && right_sign0 && ! right_sign1) {
                code_str = "$signed({{1'b0, {0}}}) * {1}"; //// *2
            }
            else if (reduce_let && ! right_sign0 && right_sign1) {
                code_str = "{0} * $signed({{1'b0, {1}}})"; //// *3
            }
            else {
                code_str = "{0} * {1}"; //// *4
            }
            right_width = -1;
            right_width1 = -1;
            rncl = 2;
            break;
            case 4: //// &
            {
                code_str = "{0} & {1}";
                right_width = width;
                right_width1 = width;
                rncl = 2;
            }
            break;
            case 5: //// |
            {
                code_str = "{0} | {1}";
                right_width = width;
                right_width1 = width;
                rncl = 2;
            }
            break;
            case 6: //// ^
            {
                code_str = "{0} ^ {1}";
                right_width = width;
                right_width1 = width;
                rncl = 2;
            }
            break;
            case 7: //// sel
            {
                code_str = "{0} ? {1} : {2}";
                // A selector wider than one bit only adds a note to list, and only when a list is
                // given. The expression is still produced.
                if (right_mod_wire != null && right_mod_wire.mod_width != 1) {
                    if (list != null) list.Add(string.Format("eq_str: width({0}) of sel({1}) != 1", right_mod_wire.mod_width, right_mod_wire.fstr(list)));
                }
                right_width = -1;
                // The selector gets -1, while both data inputs, slots {1} and {2}, get the node
                // width.
                right_width1 = width;
                rncl = 3;
            }
            break;
            case 8: //// cl
            {
                // Concatenation passes -1 for both parts instead of the node width.
                code_str = "{{{0}, {1}}}";
                right_width = -1;
                right_width1 = -1;
                rncl = 2;
            }
            break;
            default:
            ret_str = string.Format("***abnormal ope({0})***", ope);
            return ret_str;
            } //// switch

            // The count must equal the one the operator expects: 1 for let, 3 for select, 2 for
            // the rest.
            if (right_num != rncl) {
                return string.Format("***error*** code_str({0}), ope({1}), right_wires({2})", code_str, ope, right_num);
            }
            switch (right_wires.Count) {
            case 1:
            {
                ret_str = string.Format(code_str, right_mod_wire.vlog_str(right_width, sd, false, list));
                return ret_str;
            }
            case 2:
            {
                // Only the second operand of a two-operand node receives mod_neg. The first is
                // always printed with false.
                ret_str = string.Format(code_str, right_mod_wire.vlog_str(right_width, sd, false, list), right_mod_wire1.vlog_str(right_width1, sd, mod_neg, list));
                return ret_str;
            }
            case 3:
            {
                ret_str = string.Format(code_str,
                right_mod_wire.vlog_str(right_width, sd, false, list), right_mod_wire1.vlog_str(right_width1, sd, false, list), right_mod_wire2.vlog_str(right_width1, sd, false, list));
                return ret_str;
            }
            } //// switch;
            return "error in eq_str. right_wires->Count > 3";
        }

        /// <summary>
        /// Produces "name&lt;vector range&gt; = expression" using the plain eq_str. That call
        /// passes width -1, sd false and no environment or list, so reduce_let is off and width
        /// notes are dropped.
        /// </summary>
        public override string ToString() {
            if (left_wire == null) {
                return "*** error left_wire is nullptr";
            }
            return string.Format("{0}{1} = {2}", left_wire.name, Uty.vect_str(left_wire.width), eq_str());
        }

        public Wire left_wire { get { return _left_wire; } set { _left_wire = value; } }

        public int ope { get { return _ope; } set { _ope = value; } }

        public List<ModWire> right_wires { get { return _right_wires; } set { _right_wires = value; } }

        public string msg { get { return _msg; } set { _msg = value; } }

        public string rem { get { return _rem; } set { _rem = value; } }

        public bool done { get { return _done; } set { _done = value; } }

        public int clock_delay { get { return _clock_delay; } set { _clock_delay = value; } }

        public double logic_delay { get { return _logic_delay; } set { _logic_delay = value; } }

        public bool erase { get { return _erase; } set { _erase = value; } }
    }

    // other names of the Node codes
    public static class MWire {
        /// <summary>
        /// The same numeric codes under other names, so a value from any of these classes can be
        /// stored in Node.ope.
        /// </summary>
        public const int OLD = Node.OLD, NOP = Node.LET, ADD2 = Node.ADD, SUB2 = Node.SUB, MUL2 = Node.MUL,
            AND2 = Node.AND, OR2 = Node.OR, EXOR2 = Node.XOR, IF3 = Node.MPX, CONCAT2 = Node.CONCAT;
    }
    public static class EnOpe {
        /// <summary>
        /// WIRE shares 0 with Node.OLD.
        /// </summary>
        public const int WIRE = 0, D_LET = Node.LET, B_AND = Node.AND, B_OR = Node.OR, B_XOR = Node.XOR, D_MPX1 = Node.MPX, D_CAT = Node.CONCAT;
    }
    public static class Ops { public const int Mow = Node.MPX; }
}
