/*
 * Evaluates a tokenized expression over module wires and constants by recursive descent, using a
 * cursor into the token list that each parse call advances. eval_term looks at the next token and
 * picks unary plus or minus, bitwise complement, brace concatenation or an atom; reverse, reduct
 * and concat build on it. Along with the returned value, each evaluation leaves the term's
 * signedness, bit width and int value in _sd, _width and _value, which callers read through sd,
 * width and value straight after the call. Errors are added to the IndentedList and evaluation
 * goes on with 0, while a non-null StreamWriter gets a trace of atom values.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace BELVIFEN {
public class TokenClass {
    List<string> _tokens;
    List<ModWire> _right_wires;
    /// <summary>
    /// Index of the next token to hand out. It only moves forward, and empty-string tokens are
    /// stepped over.
    /// </summary>
    int _cur_idx;
    /// <summary>
    /// _sd, _width and _value describe the most recently evaluated term, and each evaluation
    /// overwrites them.
    /// </summary>
    bool _sd;
    int _width;
    int _value;
    public TokenClass(List<string> tokens, List<ModWire> right_wires) {
        _tokens = tokens;
        _right_wires = right_wires;
        _cur_idx = 0;
    }
    /// <summary>
    /// Same as next_token; used where an operator or separator is expected.
    /// </summary>
    public string get_ope() {
        string ret;
        ret = next_token();
        return ret;
    }
    /// <summary>
    /// Returns the next non-empty token and moves past it, or "" once only empty tokens remain.
    /// </summary>
    public string next_token() {
        string ret;
        if (_cur_idx >= _tokens.Count) {
            ret = "";
        } else {
            while (_tokens[_cur_idx] == "") {
                _cur_idx += 1;
                if (_cur_idx >= _tokens.Count) {
                    ret = "";
                    goto fine;
                }
            }
            int i;
            i = _cur_idx;
            _cur_idx += 1;
            ret = _tokens[i];
        }
    fine:
        return ret;
    }
    /// <summary>
    /// Builds a debug string in which the token after the cursor is wrapped in brackets and other
    /// tokens are joined by apostrophes; for tokens a, b, c with the cursor at 1 it gives "a[b]c".
    /// </summary>
    public string dump() {
        string ret ;
        int i;
        ModWire wire = null;
        ret = null;
        for (i = 0; i < _tokens.Count; i ++) {
            ret += string.Format("{0}", _tokens[i]);
            if (i == _cur_idx - 1) {
                ret += "[";
            } else if (i == _cur_idx) {
                ret += "]";
            } else if (i != _tokens.Count - 1) {
                ret += "'";
            }
        }
        ret += "\r\n right_wires: ";
        foreach (ModWire _wire in _right_wires) {
            wire = _wire;
            // Each wire is listed with its name and the lg minus st differences for its left and
            // right bounds.
            ret += string.Format("{0}({1}, {2}) ", wire.wire.name, wire.lg_left - wire.st_left, wire.lg_right - wire.st_right);
        }
        return ret;
    }
    /// <summary>
    /// Consumes one term, with prefix operators applied recursively, so "m-" "m-" "a0" gives the
    /// value of wire 0.
    /// </summary>
    public long eval_term(IndentedList list, System.IO.StreamWriter file) {
        string token;
        long ret, x;
        token = null;

        token = next_token();
        if (token == "m+") {
            // log_posi
            ret= eval_term(list, file);
        } else if (token == "m-") {
            // log_nega
            ret = -eval_term(list, file);
        } else if (token == "m~") {
            // log_neg
            x = reverse(token, list, file);
            ret = x;
        } else if (token == "m{") {
            // concatenation
            x = concat(list, file);
            ret = x;
        } else {
            // eval_atom
            x = eval_atom(token, list, file);
            ret = x;
        }
        return ret;
    }
    /// <summary>
    /// The complement is limited to the operand's width, which stays in _width because reverse does
    /// not change it.
    /// </summary>
    public long reverse(string token, IndentedList list, System.IO.StreamWriter file) {
        long ret, mask;
        long x = eval_term(list, file);
        // For a 4-bit operand of 5, a mask of 15 turns 5 (0101) into 10 (1010).
        mask = Uty.exp2(width, "reverse", list) - 1;
        ret = ~x & mask;
        return ret;
    }
    /// <summary>
    /// Folds the operand's low width bits into one 0 or 1; for width 3 and x = 6 (110), AND gives
    /// 0, OR gives 1 and XOR gives 0. _sd and _width still describe the operand afterwards.
    /// </summary>
    public long reduct(string ope, IndentedList list, System.IO.StreamWriter file) {
        long x = eval_term(list, file);
        long ret;
        int i;
        if (ope == "m&" || ope == "m_and") {
            bool AND = true;
            for (i = 0; i < width; i ++) {
                AND = AND && ((x & 1) == 1);
                x >>= 1;
            }
            ret = (AND) ? 1: 0;
        } else if (ope == "m~&" || ope == "m_nand") {
            bool NAND = true;
            for (i = 0; i < width; i ++) {
                NAND = NAND && ((x & 1) == 1);
                x >>= 1;
            }
            ret = (NAND) ? 0: 1;
        } else if (ope == "m|" || ope == "m_or") {
            bool OR = false;
            for (i = 0; i < width; i ++) {
                OR = OR || ((x & 1) == 1);
                x >>= 1;
            }
            ret = (OR) ? 1: 0;
        } else if (ope == "m~|" || ope == "m_nor") {
            bool NOR = false;
            for (i = 0; i < width; i ++) {
                NOR = NOR || ((x & 1) == 1);
                x >>= 1;
            }
            ret = (NOR) ? 0: 1;
        } else if (ope == "m^" || ope == "m_exor") {
            bool EXOR = false;
            for (i = 0; i < width; i ++) {
                EXOR = EXOR ^ (x & 1) == 1;
                x >>= 1;
            }
            ret = (EXOR) ? 1: 0;
        } else if (ope == "m~^" || ope == "m_exnor") {
            bool EXNOR = false;
            for (i = 0; i < width; i ++) {
                EXNOR = EXNOR ^ (x & 1) == 1;
                x >>= 1;
            }
            ret = (EXNOR) ? 0: 1;
        } else {
            // The operand has already been consumed at this point, so an unknown operator only
            // logs the error and gives 0.
            list.Add(string.Format("*** error(reduct): token({0}) illegal", ope));
            ret =0;
        }
        return ret;
    }
    public long concat(IndentedList list, System.IO.StreamWriter file) {
        int ii;
        long x, y;
        string ope;
        int width;
        long ret;
        string str = null;
        bool sd;

        ope = null;
        str = "";
        for (ii = _cur_idx; ii < _tokens.Count; ii ++) {
            if (_tokens[ii] == "m}") {
                break;
            }
            str += _tokens[ii] + " ";
        }
        // The first element's sign and width are saved because each later eval_term overwrites the
        // fields.
        x = eval_term(list, file);
        sd = this.sd;
        width = this.width;
        for (;;) {
            ope = get_ope();
            if (ope != "m,") {
                break;
            }
            y = eval_term(list, file);
            // A negative signed element is moved into its unsigned range so it cannot borrow from
            // the bits to its left; for example -1 of width 2 becomes 3.
            if (this.sd && y < 0) {
                y += Uty.exp2(this.width, "concat", list);
            }
            // Earlier elements shift left by the new element's width; {3 of width 2, 1 of width 1}
            // gives 3*2+1 = 7 with width 3.
            x = x * Uty.exp2(this.width, "concat:2", list) + y;
            width += this.width;
        }
        // The loop stops at any token other than a comma, and that token is already consumed
        // whether or not it is the closing brace.
        if (ope != "m}") {
            list.Add(string.Format("*** error(concat): token({0}) is not comma(m,) nor brace(m}})",ope));
        }
        // The result takes the first element's signedness and the sum of all element widths.
        _sd = sd;
        _width = width;
        ret = x;
        return ret;
    }
    public long eval_atom(string token, IndentedList list, System.IO.StreamWriter file) {
        long ret;
        string width_str, word;
        System.Text.RegularExpressions.Regex regex_s, regex_a;
        long cst;
        long constw, sgnc;
        ModWire wire;
        System.Text.RegularExpressions.Regex regex_cw, regex_sw;
        width_str = null;
        word = null;
        regex_s = null;
        regex_cw = null;
        regex_a = null;
        regex_sw = null;
        string digits = null;
        wire = null;

        regex_cw = new System.Text.RegularExpressions.Regex(@"^c(\d{1,})l\d{1,}$");
        regex_sw = new System.Text.RegularExpressions.Regex(@"^c\d{1,}l(\d{1,})$");
        if (regex_cw.IsMatch(token)) {
            width_str = regex_cw.Replace(token,"$1");
            word = regex_sw.Replace(token,"$1");
            // The digits after "c" become eval_const's value and the digits after "l" its width,
            // so "c5l3" is the unsigned value 5 with width 3.
            cst = eval_const(width_str, word, false, list);
            if (file != null) {
                file.WriteLine(string.Format("eval_atom: const({0}) = {1}", token, cst));
            }
            ret = cst;
            goto fine;
        }
        regex_s = new System.Text.RegularExpressions.Regex(@"^s(\d{1,})l\d{1,}$");
        regex_sw = new System.Text.RegularExpressions.Regex(@"^s\d{1,}l(\d{1,})$");
        // Same form as the "c" constant, but the result is marked signed.
        if (regex_s.IsMatch(token)) {
            width_str = regex_s.Replace(token,"$1");
            word = regex_sw.Replace(token,"$1");
            constw = eval_const(width_str, word, true, list);
            if (file != null) {
                file.WriteLine(string.Format("eval_atom: const_w/sgn({0}) = {1}", token, constw));
            }
            ret = constw;
            goto fine;
        }
        regex_a = new System.Text.RegularExpressions.Regex(@"^a(\d{1,})$");
        digits = "$1";
        if (regex_a.IsMatch(token)) {
            token = regex_a.Replace(token, digits);
            // After the replacement the token holds only the index digits into _right_wires, and
            // the trace line also shows this form.
            wire = _right_wires[Uty.str2int(token)];
            sgnc = eval_mod_wire(wire, list, file);
            if (file != null) {
                file.WriteLine(string.Format("eval_atom: mod_wire({0}) = {1}", token, sgnc));
            }
            ret = sgnc;
            goto fine;
        }
        // An unrecognized atom logs an error and clears all three state fields to zero.
        list.Add(string.Format("*** error(eval_atom): token({0}) illegal", token));
        _value = 0;
        _sd = false;
        _width = 0;
        ret = 0;
    fine:
    /*
     * ret = value
     * _sd
     * _width
     * _value
    */
        return ret;
    }
    /// <summary>
    /// A ModWire with no wire is a literal whose width comes from its value range. Otherwise the
    /// ModWire's own eval supplies the value and mod_width gives the width.
    /// </summary>
    public long eval_mod_wire(ModWire mod_wire, IndentedList list, System.IO.StreamWriter file) {
        bool not, minus;
        long ret, x;
        long width_min, width_max;
        not = false; // ModWire.eval applies its own not and neg
        minus = (mod_wire != null && mod_wire.neg) ? true: false;
        if (mod_wire.wire == null) {
            ret = (minus) ? -mod_wire.value: mod_wire.value;
            _value = (int)ret;
            _sd = (ret < 0) ? true: false;
            // The range always includes 0, so -3 is sized over [-3, 0] and 5 over [0, 5].
            width_max = (0 > ret) ? 0: ret;
            width_min = (0 < ret) ? 0: ret;
            _width = Uty.width(width_min, width_max);
            if (not) {
                _value = (_value == 0) ? 1: 0;
            }
            x = _value;
        } else {
            // Negation is applied inside eval; the result counts as signed when the wire is signed
            // or negated.
            x = mod_wire.eval(list);
            _value = (int)x;
            _sd = (! mod_wire.wire.sd && ! minus)? false: true;
            _width = mod_wire.mod_width;
            if (not) {
                _value = (_value == 0) ? 1: 0;
            }
            x = _value;
        }
        return x;
    }
    /// <summary>
    /// The first argument is parsed as the value and the second as the width. If parsing fails,
    /// TryParse leaves _value at 0.
    /// </summary>
    public long eval_const(string token, string width_str, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool sd, IndentedList list) {
        ///value_reg
        if (!int.TryParse(token, out _value)) {
            list.Add(string.Format("*** error(eval_const): const({0}) illegal", token));
        }
        ///width_reg
        _width = Uty.str2int(width_str);
        ///s_reg
        _sd = sd;
        long ret = _value;
        return ret;
    }
    /// <summary>
    /// Reading eot moves the cursor past empty tokens, so it changes state even though it is a
    /// property.
    /// </summary>
    public bool eot {
    [return: MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    get {bool ret;

        if (_cur_idx >= _tokens.Count) {
            ret =  true;
        } else {
            while (_tokens[_cur_idx] == "") {
                _cur_idx += 1;
                if (_cur_idx >= _tokens.Count) {
                    ret = true;
                    goto fine;
                }
            }
            // This line is reached only when the cursor sits on a non-empty token, so it yields
            // false.
            ret = (_cur_idx >= _tokens.Count) ? true: false;
        }
    fine:
        return ret;
    }
    }
    /// <summary>
    /// Signedness of the last evaluated term; the U1 attribute marshals the bool as one byte.
    /// </summary>
    public bool sd {
    [return: MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    get {bool x;
        x = _sd;
        return x;
    }
    }
    public int width {
        get {int x;
        x = _width;
        return x;
    }
    }
    public int value {
        get {int x;
        x = _value;
        return x;
    }
    }
}
}
