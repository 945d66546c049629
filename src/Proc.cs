/*
 * Lowers the parsed expressions of one procedure into a flat, ordered list of AllocProc steps, and
 * keeps the procedure's place in a tree of nested procedures. alloc_term and alloc_terms walk
 * Terms and Term nodes. They lower the operands first and then hand the operand list to a combiner
 * picked by the group's level, so operands are lowered before the step that consumes them is
 * appended. Intermediate results get temporaries named _var0, _var1 and so on from tmp_var.
 * make_ioports then derives inports and outports from those steps, and outcnt, incnt and rec_check
 * reach other procedures through search, which looks in children and then up the parent chain.
 * Static and unsafe helpers prepare text and tokens: uniform_lines and uniform_line strip comments
 * and join continuation lines, gather_const merges number fragments, and set_vars collects a
 * parenthesised argument list. Problems are recorded in errors with a line number, and lowering
 * carries on after them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace BELVIFEN
{
    public class Proc
    {
        /// <summary>
        /// Key that search, outcnt, incnt and rec_check compare against; the constructor leaves it
        /// unset.
        /// </summary>
        public string name;
        /// <summary>
        /// Starts at 0 and nothing in this class changes it afterwards; disp prints it.
        /// </summary>
        public int level;
        /// <summary>
        /// Filled by make_ioports with named inputs that no step of this procedure writes; incnt
        /// reports its size to callers of this procedure.
        /// </summary>
        public List<Var> inports;
        /// <summary>
        /// Filled by make_ioports with step outputs that no step of this procedure reads; outcnt
        /// uses its size to decide how many result variables a call gets.
        /// </summary>
        public List<Var> outports;
        /// <summary>
        /// Enclosing procedure; search climbs through it, and a null parent ends the lookup.
        /// </summary>
        public Proc parent;
        /// <summary>
        /// Nested procedures, looked up first by search and printed after this procedure's own
        /// steps by disp.
        /// </summary>
        public List<Proc> children;
        /// <summary>
        /// Ordered lowering output. The alloc_* methods append to it and lower operands before
        /// appending the step that consumes them, so producing steps come first.
        /// </summary>
        public List<AllocProc> alloc_procs;
        public List<Var> vars;  // local variable region
        public Terms root_terms;
        /// <summary>
        /// Counter behind tmp_var; it grows by one per temporary and is not reset here, so
        /// temporary names stay distinct within one procedure.
        /// </summary>
        public int tmp_idx;
        /// <summary>
        /// Read for use_logic_mul, which picks _mull or _mul in alloc_mul_ex.
        /// </summary>
        public Eiviron eiviron;
        public IndentedList list;
        /// <summary>
        /// Shared error sink; lowering records problems here and keeps going instead of stopping.
        /// </summary>
        public Errors errors;
        /// <summary>
        /// Line number used for errors that have no better position, such as those from simplify
        /// and rec_check.
        /// </summary>
        public int ln;

        /// <summary>
        /// Allocates empty collections and stores the shared objects. name and parent are left
        /// unset, level and tmp_idx start at 0, and root_terms is built from null and this line
        /// number.
        /// </summary>
        public Proc(Eiviron eiviron, Errors errors, IndentedList list, int ln)
        {
            //Initialize
            inports = new List<Var>();
            outports = new List<Var>();
            children = new List<Proc>();
            alloc_procs = new List<AllocProc>();
            root_terms = new Terms(null, ln);
            vars = new List<Var>();

            //Body
            this.eiviron = eiviron;
            this.errors = errors;
            this.list = list;
            level = 0;
            tmp_idx = 0;
            this.ln = ln;
        }
        /// <summary>
        /// Turns raw source into cleaned logical lines in three passes. First, block comments are
        /// removed from the whole text. Next, each physical line loses carriage returns, tabs, line
        /// comments and trailing spaces. Last, lines ending in a continuation character are joined
        /// with the line after them.
        /// </summary>
        string[] uniform_lines(string source)
        {
            string[] lines;
            string line;
            string target;
            lines = null;
            line = null;

            //コメントを削除する
            target = source;
            while(true)
            {
                int is_comment = target.IndexOf("/*");
                if (is_comment < 0)
                    break;
                int end_pos = target.IndexOf("*/");
                if (end_pos < 0)
                {
                    target = target.Substring(0, is_comment);
                    break;
                }
                else if(end_pos < is_comment)
                {
                    target = target.Substring(0, end_pos) + target.Substring(end_pos + 2, target.Length - end_pos - 2);
                    continue;
                }
                if(0 <= is_comment && is_comment < end_pos)
                {
                    target = target.Substring(0, is_comment) + target.Substring(end_pos + 2, target.Length - end_pos - 2);
                }
            }
            // Only '\n' splits lines; a '\r' left at the end of a line is skipped character by
            // character below.
            lines = target.Split('\n');  //改行区切り
            int j, k;
            k = 0;
            for (int i = 0; i < lines.Length; i++)  //不要なスペースを取る
            {
                // Empty lines are not copied forward, so they disappear from the result.
                if (lines[i].Length <= 0)
                    continue;
                j = 0;
                line = "";
                while (j < lines[i].Length)
                {
                    if (lines[i][j] == '\r')
                    {
                        j++;
                        continue;
                    }
                    else if (lines[i][j] == '\t')
                    {
                        // A tab pads with spaces until the line length reaches the next multiple
                        // of Module1.cb; if the length is already a multiple, a full Module1.cb
                        // spaces are added.
                        for (int m = line.Length % Module1.cb; m < Module1.cb; m++)
                        {
                            line += " ";
                        }
                    }
                    else
                        line += lines[i][j];
                    j++;
                }
                // A line that starts with "//" after tab expansion is dropped; a "//" further in
                // cuts the line at that point.
                j = line.IndexOf("//");
                if (j == 0)
                    continue;
                if (j > 0)
                    line = line.Substring(0, j);
                // The length check stops at one character, so a line that was all spaces, or
                // spaces before a "//", is kept as a single space.
                while (line.Length > 1 && line[line.Length - 1] == ' ')
                {
                    line = line.Substring(0, line.Length - 1);
                }
                // Kept lines are packed at the front, and the array is then cut to the k kept
                // lines.
                lines[k] = line;
                k++;
            }
            Array.Resize(ref lines, k);
            // A line whose last character is a comma, '(', '=' or '.' continues on the next line.
            Regex r = new Regex(@"[,(=.]");
            //連続する行の処理
            for (int i = 0; i < lines.Length; i++)
            {
                // The last line has no following line to join.
                if (i + 1 < lines.Length && lines[i].Length > 0 && (r.IsMatch(lines[i].Substring(lines[i].Length - 1, 1))))//行末が',(='なら
                {//次の行を足す
                    // The lines are joined with no separator, and the later lines shift up by one.
                    // Example: "f(a," followed by "b)" becomes "f(a,b)".
                    lines[i] = lines[i] + lines[i + 1];  //次の行を付加
                    for (j = i + 1; j < lines.Length - 1; j++)
                    {
                        lines[j] = lines[j + 1];
                    }
                    Array.Resize(ref lines, lines.Length - 1);
                    // The appended line has been shifted out, so the joined line is checked again.
                    i--;  //一行ずれるので
                }
            }
            return lines;
        }
        //１行単位に処理する
        unsafe string uniform_line(string[] source, int *idx)
        {
            string line = null;
            string target;
            int m;
            bool cnct_flg;
            Regex r = null;
            target = null;

            line = "";
            r = new Regex(@"[\,\(\=\.]");
            //連続する行の処理
            cnct_flg = false;
            do
            {
                // The index moves only from the second pass on, so the first pass reads
                // source[*idx] itself.
                if(cnct_flg == true)
                    *idx = *idx + 1;  //次の行
                if(*idx >= source.Length)
                    break;  //文末の処理が済んだので終了、または、istreamが終了してる
                target = source[*idx];
                //target取得
                if (target.Length == 0)
                    continue;
                if(cnct_flg == true)
                {
                    // Leading spaces of a continuation line collapse to one space. Example: "x ="
                    // followed by "   y" becomes "x = y".
                    while (target.IndexOf(" ") == 0)
                    {
                        target = target.Substring(1, target.Length - 1);
                    }
                    target = " " + target;
                }

                while (true)
                {
                    m = target.IndexOf("/*");
                    if (m < 0)
                        break;
                    if(m > 0)
                        line += target.Substring(0, m);
                    target = Module1.decom1(target, source, idx);
                }
                line += target;

                // "//" is searched in the whole accumulated line, so a comment on a joined line
                // cuts everything after it.
                m = line.IndexOf("//");
                if (m >= 0)
                {
                    if (m != 0)
                    {
                        line = line.Substring(0, m);
                    }
                    else
                        line = "";
                }
                // As in uniform_lines, trimming stops at one character.
                while (line.Length > 1 && line[line.Length - 1] == ' ')
                {
                    line = line.Substring(0, line.Length - 1);
                }
                cnct_flg = true;
            } while (line.Length > 0 && r.IsMatch(line.Substring(line.Length - 1, 1)));
            return line;
        }
        /// <summary>
        /// Follows call nodes depth-first with the names on the current path. A repeat means
        /// recursion; it is reported and the search stops. Self-calls are skipped, so direct
        /// self-recursion is not reported here. A name is removed again once its calls have been
        /// walked, so reaching the same function again by another path is no repeat.
        /// </summary>
        public bool rec_check(List<string> alloc_names, IndentedList list, Errors compile_errors)
        {

            if (this == null)
                return false;
            // On a repeat the error goes on this procedure's line and the name is not removed, so
            // alloc_names is left holding the path that led here.
            if (alloc_names.Contains(this.name))
            {
                errors.Add(ln, string.Format("{0} called recursivly", name));
                return true;
            }
            alloc_names.Add(name);
            foreach (AllocProc ap in alloc_procs)
            {
                if (ap.name == this.name)
                    continue;
                // search returns null for a standard function name, which calls no procedure.
                Proc callee = search(ap.name);
                // search runs from this procedure, so callees are resolved through its children
                // and then through its ancestors' children. The first repeat found ends the whole
                // walk.
                if (callee != null && callee.rec_check(alloc_names, list, errors))
                    return true;
            }
            alloc_names.Remove(name);
            return false;
        }
        /// <summary>
        /// Renders a Terms node as a header holding its level and the dangling operator's text
        /// ("none" when there is none), then one indented line per term. disp_term and disp_terms
        /// call each other, and the indent grows by one for each nested Terms.
        /// </summary>
        public string disp_terms(Terms terms, int level)
        {
            string targ = null;
            string op_share;

            if (terms.dangling == null)
                op_share = "none";
            else
                op_share = terms.dangling.str;  // share

            targ = string.Format("terms: level({0}), dangling({1})\r\n", terms.level, op_share);
            foreach (Term t in terms.terms)
            {
                targ += string.Format("{0}term: {1}\r\n", Uty.space_str(level), disp_term(t, level + 1));
            }
            return targ;
        }
        /// <summary>
        /// Prefixes the term's operator text and a space, then renders the first part present. A
        /// var term is printed through the Term's own string conversion, not its var. A unary term
        /// is printed as its operator glued to the rendered operand, and a nested group goes
        /// through disp_terms. A term whose only part is func_alloc yields null.
        /// </summary>
        public string disp_term(Term term, int level)
        {
            string terms = null;
            string ope;
            if (term.ope == null)
            {
                ope = "";
            }
            else
            {
                ope = term.ope.str + " ";
            }
            if (term.var != null)
            {
                terms = ope + string.Format("{0}", term);
            }
            else if (term.ope_term != null)
            {
                terms = ope + string.Format("{0}{1}", term.ope_term.ope.str, disp_term(term.ope_term.term, level));
            }
            else if (term.terms != null)
                terms = ope + disp_terms(term.terms, level);
            return terms;
        }
        /// <summary>
        /// Dumps this procedure and its subtree as text: a header with name and level, the port
        /// names, one line per step, and then each child at one more indent. Example: an _add step
        /// writing _var0 from a and b prints as "( _var0 ) = _add( a b )".
        /// </summary>
        public string disp(int level)
        {
            string targ = null;
            Var in0 = null;
            Var out0;
            AllocProc pco = null;
            Var invar0;
            Var outvar0 = null;
            Proc func0 = null;

            in0 = null;
            out0 = null;
            pco = null;
            invar0 = null;
            outvar0 = null;
            func0 = null;

            // The trailing indent makes the inports line that follows line up under the header.
            targ = string.Format("{0}func({1}): level({2})\r\n{0}", Uty.space_str(level), name, this.level);
            targ += "   inports: ";
            foreach (Var var0_loopVariable in inports)
            {
                in0 = var0_loopVariable;
                targ += in0.name + " ";
            }
            targ += string.Format("\r\n{0}  outports: ", Uty.space_str(level));
            foreach (Var var0_loopVariable in outports)
            {
                out0 = var0_loopVariable;
                targ += out0.name + " ";
            }
            targ += "\r\n";
            foreach (AllocProc alloc_proc0_loopVariable in alloc_procs)
            {
                pco = alloc_proc0_loopVariable;
                targ += Uty.space_str(level) + "( ";
                foreach (Var var0_loopVariable in pco.outvars)
                {
                    outvar0 = var0_loopVariable;
                    targ += outvar0.name + " ";
                }
                targ += ") = " + pco.name + "( ";
                foreach (Var var0_loopVariable in pco.invars)
                {
                    invar0 = var0_loopVariable;
                    targ += invar0.name + " ";
                }
                targ += ")\r\n";
            }
            foreach (Proc func0_loopVariable in children)
            {
                func0 = func0_loopVariable;
                targ += func0.disp(level + 1);
            }
            return targ;
        }
        /// <summary>
        /// Derives the ports from the steps by name. Inputs and outputs are first gathered without
        /// duplicate names, keeping the first Var seen for each name. Inports are named inputs that
        /// no step writes, and outports are outputs that no step reads. Example: steps ( x ) =
        /// _add( a b ) and ( y ) = _mul( x c ) give inports a, b and c when those are names, and
        /// outports y. Results are appended to the existing lists, which are not cleared first.
        /// </summary>
        public void make_ioports()
        {
            List<Var> difs = null;
            List<Var> outs = null;

            difs = new List<Var>();
            outs = new List<Var>();
            foreach (AllocProc proc in alloc_procs)
            {
                foreach(Var invar in proc.invars)
                {
                    bool isExist = false;
                    foreach(Var difvar in difs)
                    {
                        if (difvar != null && invar != null && difvar.name == invar.name)
                            isExist = true;
                    }
                    if(!isExist)
                    {
                        difs.Add(invar);
                    }
                }
                foreach (Var outvar in proc.outvars)
                {
                    bool isExist = false;
                    foreach (Var difvar in outs)
                    {
                        if (difvar != null && outvar != null && difvar.name == outvar.name)
                            isExist = true;
                    }
                    if (!isExist)
                    {
                        outs.Add(outvar);
                    }
                }
            }
            foreach (Var inp in difs)
            {
                if (inp == null)
                    continue;
                // Starting from !is_name means an input whose is_name is false never becomes an
                // inport.
                bool isExist = !inp.is_name;
                foreach (Var outp in outs)
                {
                    if (outp != null && inp != null && outp.name == inp.name)
                        isExist = true;
                }
                if(!isExist)
                {
                    inports.Add(inp);
                }
            }
            foreach (Var outp in outs)
            {
                bool isExist = false;
                foreach (Var inp in difs)
                {
                    if (inp != null && outp != null && inp.name == outp.name)
                        isExist = true;
                }
                if (!isExist)
                {
                    outports.Add(outp);
                }
            }
        }
        /// <summary>
        /// Finds a local by its str text or creates it, so repeated lookups of one name share a
        /// single non-temporary Var in vars.
        /// </summary>
        public Var get_var(IntStr int_str)
        {
            Var var0;
            Var var;
            Var ret = null;
            var0 = null;
            foreach (Var var_loopVariable in vars)
            {
                var = var_loopVariable;
                if (var.name == int_str.str)
                {
                    ret = var;
                    break;
                }
            }
            if (ret == null)
            {
                var0 = new Var(int_str.str);
                var0.is_tmp = false;
                vars.Add(var0);
                ret = var0;
            }
            return ret;
        }
        /// <summary>
        /// Same lookup-or-create as the IntStr overload, keyed by a plain string.
        /// </summary>
        public Var get_var(string name)
        {
            Var var0;
            Var var;
            Var ret = null;
            var0 = null;
            foreach (Var var_loopVariable in vars)
            {
                var = var_loopVariable;
                if (var.name == name)
                {
                    ret = var;
                    break;
                }
            }
            if (ret == null)
            {
                var0 = new Var(name);
                var0.is_tmp = false;
                vars.Add(var0);
                ret = var0;
            }
            return ret;
        }
        /// <summary>
        /// Creates a temporary named from the running counter (first _var0, then _var1 and so on),
        /// marks it is_tmp, adds it to vars and stores func as its proc. Callers pass an operand's
        /// proc or the func they received, and alloc_term passes null for func, so the stored proc
        /// can be null.
        /// </summary>
        public Var tmp_var(Proc func)
        {
            Var var0 = null, result;
            int tmp_idx0;
            tmp_idx0 = tmp_idx;
            tmp_idx = tmp_idx + 1;

            var0 = new Var(string.Format("_var{0}", tmp_idx0));
            var0.is_tmp = true;
            vars.Add(var0);
            var0.proc = func;
            result = var0;
            return result;
        }
        /// <summary>
        /// Lowers one term, optionally into the given target. The first part present decides the
        /// route, checked in this order: unary, nested group, function call, plain var. A null
        /// term, or one with none of these parts, gives null.
        /// </summary>
        public Var alloc_term(Var @out, Term term)
        {
            if (term == null)
                return null;
            if (term.ope_term != null)
                return alloc_ope_term(@out, term.ope_term, null, term.ln);
            if (term.terms != null)
                return alloc_terms(@out, term.terms, null, term.ln);
            if (term.func_alloc != null)
                return alloc_func(@out, term.func_alloc);
            if (term.var != null)
                return alloc_var(@out, term.var, term.ln);
            return null;
        }
        /// <summary>
        /// Without a target, the var itself is the result and no step is emitted. With a target, a
        /// "let" step copies var into the target, and the target is returned.
        /// </summary>
        public Var alloc_var(Var @out, Var var, int ln)
        {
            AllocProc let_alloc = null;
            if (@out == null)
                return var;
            let_alloc = new AllocProc(@out, ln);
            let_alloc.name = "let";
            let_alloc.invars.Add(var);
            alloc_procs.Add(let_alloc);
            return @out;
        }

        /// <summary>
        /// Lowers a Terms group. Every term is lowered without a target and paired with its
        /// operator, and the list then goes to the combiner chosen by the group's level. Bad
        /// operators or vars are reported but still kept in the list, so the combiner sees every
        /// operand.
        /// </summary>
        public Var alloc_terms(Var @out, Terms terms, Proc func, int ln)
        {

            List<OpeVar> ope_var_tbl = null;
            Term t = null;
            Ope ope;
            Var v;
            int operators;
            ope = null;
            v = null;

            if (terms == null)
                return null;
            ope_var_tbl = new List<OpeVar>();
            foreach (Term t_loopVariable in terms.terms)
            {
                t = t_loopVariable;
                ope = t.ope;
                // No target is passed, so each operand gets its own var or temporary.
                v = alloc_term(null, t);

                // An operator with level above 12 is rejected here. This check comes before the
                // var check, so such an entry is not also checked for a bad var.
                if (ope != null && ope.level > 12)
                {
                    string ope_name;
                    if (ope == null)
                        ope_name = "null";
                    else
                        ope_name = ope.str;
                    errors.Add(ln, string.Format("illegal operator({0})", ope_name));
                }
                else if (v == null || v.is_abnormal)
                {
                    if (v != null)
                    {
                        // An abnormal temporary passes without a message; only non-temporary
                        // abnormal vars are reported.
                        if (!v.is_tmp)
                        {
                            errors.Add(ln, string.Format("illegal var({0})", v.name));
                        }
                    }
                    else
                        errors.Add(ln, "null var detected");
                }
                ope_var_tbl.Add(new OpeVar(ope, v));
            }
            // The level minus 2 picks the combiner: level 2 comma, 3 assignment, 4 conditional, 5
            // _or, 6 _exor, 7 _and, 8 comparison, 9 add and subtract, 10 multiply and divide, 11
            // power; any other level gives alloc_error. Example: a group at level 9 maps to 7 and
            // goes to alloc_add_sub.
            if (ope_var_tbl.Count > 1)
            {
                operators = terms.level;  //区分記号順値に変換
                operators = operators - 2;
                switch (operators)
                {
                    case 0:
                        return alloc_comma(@out, ope_var_tbl, func, ln);
                    case 1:
                        return alloc_let(@out, ope_var_tbl, func, ln);
                    case 2:
                        return alloc_if_eq(@out, ope_var_tbl, func, ln);
                    case 3:
                        return alloc_logic_ope(@out, ope_var_tbl, "_or", func, ln);
                    case 4:
                        return alloc_logic_ope(@out, ope_var_tbl, "_exor", func, ln);
                    case 5:
                        return alloc_logic_ope(@out, ope_var_tbl, "_and", func, ln);
                    case 6:
                        return alloc_comp_ope(@out, ope_var_tbl, func, ln);
                    case 7:
                        return alloc_add_sub(@out, ope_var_tbl, func, ln);
                    case 8:
                        return alloc_mul_div(@out, ope_var_tbl, func, ln);
                    case 9:
                        return alloc_power(@out, ope_var_tbl, func, ln);
                    default:
                        return alloc_error(terms);
                }
            }
            else if (ope_var_tbl.Count == 1)
            {
                // A single operand is returned as it is; the target is not written in this case.
                return ope_var_tbl[0].var;
            }
            else
            {
                // An empty group is reported twice, once here and once by alloc_error, and gives
                // null.
                errors.Add(ln, string.Format("terms count({0}) < 1", ope_var_tbl.Count));
                return alloc_error(terms);
            }
        }
        /// <summary>
        /// Returns the number of results a call to func_name yields. A procedure found by search
        /// gives its outports count; otherwise a standard function of that name gives its
        /// outvar_names count; otherwise the result is -1. A found procedure wins over a standard
        /// function with the same name. outports is filled in this class only by make_ioports, so a
        /// procedure whose make_ioports has not run yet counts 0.
        /// </summary>
        public int outcnt(string func_name)
        {
            int idx;
            Proc func = null;

            //proc.func_alloc.nameがprocの一つなら
            //Convertで先に処理しておけば判定しやすい
            func = search(func_name);
            if (func != null)
                return func.outports.Count();
            else
            {
                for (idx = 0; idx < Uty.std_funcs.Length; idx++)
                {
                    if (Uty.std_funcs[idx].name == func_name)
                    {
                        return Uty.std_funcs[idx].outvar_names.Count();
                    }
                }
            }
            return -1;
        }
        /// <summary>
        /// Mirrors outcnt for argument counts, read from inports or invar_names, and gives -1 when
        /// the name is unknown.
        /// </summary>
        public int incnt(string func_name)
        {
            int idx;
            Proc func = null;

            //proc.func_alloc.nameがprocの一つなら
            //Convertで先に処理しておけば判定しやすい
            func = search(func_name);
            if (func != null)
                return func.inports.Count;
            else
            {
                for (idx = 0; idx < Uty.std_funcs.Length; idx++)
                {
                    if (Uty.std_funcs[idx].name == func_name)
                    {
                        return Uty.std_funcs[idx].invar_names.Count();
                    }
                }
            }
            return -1;
        }
        //AllocProcの処理
        public Var alloc_func(Var @out, FuncAlloc func_alloc)
        {
            AllocProc alloc_proc = null;
            Var invar = null;
            Var invar0 = null;
            int outcnt0;
            int incnt0;
            Var outvar = null;

            invar = null;
            invar0 = null;
            outvar = null;

            // func_alloc.proc becomes the temporary's proc.
            if (@out == null)
            {
                @out = tmp_var(func_alloc.proc);
            }
            alloc_proc = new AllocProc(func_alloc.ln);
            alloc_proc.name = func_alloc.name;
            outcnt0 = outcnt(func_alloc.name);
            if (outcnt0 == 1)
                alloc_proc.outvars.Add(@out);
            else if (outcnt0 > 1)
            {
                @out.vars = new List<Var>();
                for (int i = 0; i < outcnt0; i++)
                {
                    outvar = tmp_var(func_alloc.proc);
                    alloc_proc.outvars.Add(outvar);
                    @out.vars.Add(outvar);
                }
            }
            else
            {
                errors.Add(func_alloc.ln, string.Format("function({0}) not found", func_alloc.name));
            }
            incnt0 = incnt(func_alloc.name);
            // A comma group from the arguments is spread into separate inputs, a single var
            // becomes one input, and a null result adds none. Example: f(a, b) lowers to a group
            // holding a and b, giving invars a and b.
            invar = alloc_terms(null, func_alloc.terms, null, func_alloc.ln);
            if (invar != null)
            {
                if (invar.vars == null)
                {
                    alloc_proc.invars.Add(invar);
                }
                else
                {
                    foreach (Var var_loopVariable in invar.vars)
                    {
                        invar0 = var_loopVariable;
                        alloc_proc.invars.Add(invar0);
                    }
                }
            }
            alloc_procs.Add(alloc_proc);
            return @out;
        }
        /// <summary>
        /// Lowers a unary operator. Unary + emits nothing and lowers the operand straight into the
        /// target. Otherwise the operand is lowered first, then a step writes the target or a new
        /// temporary, mapping - to _neg, ! to _not, !! to _notnot, -! to _signot and -!! to
        /// _signotnot. An unknown operator is reported and still emitted under a placeholder name.
        /// </summary>
        public Var alloc_ope_term(Var @out, OpeTerm ope_term, Proc func, int ln)
        {
            Ope ope = null;
            Term term = null;
            AllocProc alloc_proc = null;
            Var invar;

            ope = ope_term.ope;
            term = ope_term.term;

            if (ope.str == "+")
                return alloc_term(@out, term);
            invar = alloc_term(null, term);
            if (@out == null)
            {
                @out = tmp_var(func);
            }
            alloc_proc = new AllocProc(@out, ln);
            alloc_proc.invars.Add(invar);
            if (ope.str == "-")
            {
                // Double negation: when the operand is itself a unary -, its inner term is lowered
                // into the target and the step built here is not added.
                if (term.ope_term != null && term.ope_term.ope.str == "-")
                {
                    return alloc_term(@out, term.ope_term.term);
                }
                else
                    alloc_proc.name = "_neg";
            }
            else if (ope.str == "!")
                alloc_proc.name = "_not";
            else if (ope.str == "!!")
                alloc_proc.name = "_notnot";
            else if (ope.str == "-!")
                alloc_proc.name = "_signot";
            else if (ope.str == "-!!")
                alloc_proc.name = "_signotnot";
            else
            {
                alloc_proc.name = string.Format("unary_operator({0})", ope.str);
                errors.Add(ln, string.Format("unary operator({0}) not proper", ope.str));
            }
            alloc_procs.Add(alloc_proc);
            return @out;
        }

        /// <summary>
        /// The operators that call this take single values. An operand that is a group (non-empty
        /// vars) is reported and replaced in place by the group's first member, so (a, b) + c
        /// carries on as a + c with an error. A null list or a null var is reported and left as it
        /// is.
        /// </summary>
        public void simplify(List<OpeVar> ope_vars, string str)
        {
            OpeVar o;
            if (ope_vars == null)
            {
                errors.Add(ln, string.Format("null var list for {0}", str));
                return;
            }
            foreach (OpeVar o_loopVariable in ope_vars)
            {
                o = o_loopVariable;
                if (o.var == null)
                {
                    errors.Add(ln, "ope_var has no var");
                    continue;
                }
                if (o.var.vars == null || o.var.vars.Count == 0)
                    continue;
                errors.Add(ln, string.Format("{0} cannot process var list", str));
                o.var = o.var.vars[0];
            }
        }
        /// <summary>
        /// Splits operands into names (is_name set) and everything else, which goes to consts; a
        /// null var is reported and dropped. Each side is summed on its own and the two sums are
        /// then added, so non-name operands end up in one subtree and names in another.
        /// </summary>
        public Var alloc_add_sub(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            OpeVar var = null;
            List<OpeVar> consts = null;  //定数
            List<OpeVar> names = null;  //ラベル
            List<OpeVar> op_vars2 = null;
            Var ret;

            simplify(ope_vars, "operator('+' or '-')");
            //const or name 変数の取り出し
            consts = new List<OpeVar>();  // const
            names = new List<OpeVar>();  // name
            foreach (OpeVar var_loopVariable in ope_vars)
            {
                var = var_loopVariable;
                Object[] args;
                if (var.var == null)
                {
                    args = new object[] {  };
                    errors.Add(ln, string.Format("var is null", args));
                }
                else if (var.var.is_const)
                {
                    consts.Add(var);
                }
                else if (var.var.is_name)
                {
                    names.Add(var);
                }
                else if (var.var.is_abnormal)
                {
                    consts.Add(var);
                }
                else
                {
                    consts.Add(var);
                }
            }
            // With only one kind present, the whole list is reduced at once.
            if (consts.Count == 0)
            {
                return alloc_add_sub_ex(@out, names, func, ln);
            }
            else if (names.Count == 0)
            {
                return alloc_add_sub_ex(@out, consts, func, ln);
            }
            else
            {
                op_vars2 = new List<OpeVar>();  // op, var

                // A side with several entries is reduced into a temporary tagged with a new "+"
                // operator, so its own signs are already applied inside it. A side with one entry
                // keeps its original operator. The const side comes first.
                if (consts.Count > 1)
                {
                    op_vars2.Add(new OpeVar(new Ope("+"), alloc_add_sub_ex(null, consts, func, ln)));
                }
                else
                    op_vars2.Add(consts[0]);
                if (names.Count > 1)
                {
                    op_vars2.Add(new OpeVar(new Ope("+"), alloc_add_sub_ex(null, names, func, ln)));
                }
                else
                    op_vars2.Add(names[0]);
                ret = alloc_add_sub_ex(@out, op_vars2, func, ln);
            }
            Var ret0;
            ret0 = ret;
            return ret0;
        }
        /// <summary>
        /// Reduces signed operands pairwise. Each round pairs entries 0 and 1, 2 and 3, and so on
        /// into new temporaries, carrying an odd last entry over, until two remain for the final
        /// step into the target. The step name follows the inv flags of its left and right
        /// operators: neither gives _add, right only _sub, left only _neg_add, both _neg_sub.
        /// Example: operands a b c d e go through rounds t0=(a,b), t1=(c,d), e, then t2=(t0,t1), e,
        /// then target=(t2,e), four steps in all.
        /// </summary>
        public Var alloc_add_sub_ex(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            int i;
            AllocProc alloc_proc;
            List<OpeVar> ope_vars_out = null;
            Var result;
            Var out_var = null;
            alloc_proc = null;
            bool left_inv;
            bool right_inv;
            bool first_inv;
            bool second_inv;
            OpeVar opv;
            AllocProc alloc_proc0 = null;

            // The target is created from the first operand's proc before the count check, so the
            // fewer-than-two path leaves it unused.
            if (@out == null)
            {
                @out = tmp_var(ope_vars[0].var.proc);
            }

            // With fewer than two operands, the first operand's var comes back (or null when there
            // is none) and no step is emitted.
            if (ope_vars.Count < 2)
            {
                errors.Add(ln, "operand < 2");
                if (ope_vars.Count != 0)
                {
                    result = ope_vars[0].var;
                }
                else
                    result = null;

            }
            else
            {
                //２つ以上なら、２つごとにノードを作る
                while (ope_vars.Count > 2)
                {
                    ope_vars_out = new List<OpeVar>();
                    for (i = 0; i < ope_vars.Count; i = i + 2)
                    {
                        if (i >= ope_vars.Count - 1)
                        {
                            ope_vars_out.Add(ope_vars[i]);
                        }
                        else
                        {
                            if (ope_vars[i].ope == null)
                                left_inv = false;
                            else
                                left_inv = ope_vars[i].ope.inv;
                            if (ope_vars[i + 1].ope == null)
                                right_inv = false;
                            else
                                right_inv = ope_vars[i + 1].ope.inv;
                            //alloc_procを出力
                            out_var = tmp_var(ope_vars[i].var.proc);
                            alloc_proc = new AllocProc(out_var, ln);
                            if (left_inv)
                            {
                                if (right_inv)
                                    alloc_proc.name = "_neg_sub";
                                else
                                    alloc_proc.name = "_neg_add";
                            }
                            else
                            {
                                if (right_inv)
                                {
                                    alloc_proc.name = "_sub";
                                }
                                else
                                    alloc_proc.name = "_add";
                            }
                            alloc_proc.invars.Add(ope_vars[i].var);  // 左辺
                            alloc_proc.invars.Add(ope_vars[i + 1].var);  // 右辺
                            alloc_procs.Add(alloc_proc);
                            // The new entry carries a fresh "+" operator, so its sign in the next
                            // round comes from that Ope's inv flag.
                            ope_vars_out.Add(new OpeVar(new Ope("+"), out_var));
                        }
                    }

                    // The caller's list is emptied and refilled, so after the call it holds the
                    // reduced entries.
                    ope_vars.Clear();
                    foreach (OpeVar opv_loopVariable in ope_vars_out)
                    {
                        opv = opv_loopVariable;
                        ope_vars.Add(opv);
                    }
                }
                if (ope_vars[0].ope == null)
                    first_inv = false;
                else
                    first_inv = ope_vars[0].ope.inv;
                bool second_ope_inv;
                if (ope_vars.Count >= 2 && ope_vars[1].ope != null)
                    second_ope_inv = ope_vars[1].ope.inv;
                else
                    second_ope_inv = false;
                second_inv = second_ope_inv;
                alloc_proc0 = new AllocProc(@out, ln);
                if (first_inv)
                {
                    if (second_inv)
                        alloc_proc0.name = "_neg_sub";
                    else
                        alloc_proc0.name = "_neg_add";
                }
                else
                {
                    if (second_inv)
                    {
                        alloc_proc0.name = "_sub";
                    }
                    else
                        alloc_proc0.name = "_add";
                }
                alloc_proc0.invars.Add(ope_vars[0].var);
                alloc_proc0.invars.Add(ope_vars[1].var);
                alloc_procs.Add(alloc_proc0);
                result = @out;
            }

            Var result0;
            result0 = result;
            return result0;
        }
        /// <summary>
        /// Factors whose operator has inv set go to the denominator list; all others go to the
        /// numerator list. With any denominators, the result is one _div of the numerator product
        /// by the denominator product; example: a * b / c / d lowers to _div(a*b, c*d). Without
        /// denominators the result is a plain product.
        /// </summary>
        public Var alloc_mul_div(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            OpeVar var = null;
            List<Var> div_consts = null;  //逆元
            List<Var> names = null;
            Var result;
            Var right_term;
            Var left_term = null;
            Var out_var;
            out_var = null;



            //変数を順番に見ていく
            simplify(ope_vars, "operator('*' or '/')");
            names = new List<Var>();  // name
            div_consts = new List<Var>();  // 逆元
            foreach (OpeVar var_loopVariable in ope_vars)
            {
                var = var_loopVariable;
                if (var.ope != null && var.ope.inv)
                {
                    div_consts.Add(var.var);
                }
                else
                    names.Add(var.var);
            }
            if (div_consts.Count != 0)
            {
                // The denominator product is lowered first, so its steps come before the
                // numerator's.
                right_term = alloc_mul(null, div_consts, func, ln);
                out_var = alloc_mul(null, names, func, ln);
                left_term = right_term;
                result = alloc_div(@out, out_var, left_term, func, ln);
            }
            else
            {
                result = alloc_mul(@out, names, func, ln);
            }
            Var result0;
            result0 = result;
            return result0;
        }
        /// <summary>
        /// Emits one _div step with inputs in numerator, denominator order. It writes the target,
        /// or a new temporary that takes the numerator's proc.
        /// </summary>
        public Var alloc_div(Var @out, Var num, Var den, Proc func, int ln)
        {
            AllocProc alloc_proc = null;
            if (@out == null)
            {
                @out = tmp_var(num.proc);
            }
            alloc_proc = new AllocProc(@out, ln);
            alloc_proc.name = "_div";
            alloc_proc.invars.Add(num);
            alloc_proc.invars.Add(den);
            alloc_procs.Add(alloc_proc);
            Var ret = @out;
            Var ret0;
            ret0 = ret;
            return ret0;
        }
        /// <summary>
        /// Groups factors the way alloc_add_sub does: names go into one product and all other
        /// non-null factors into another, then the two products are multiplied. A null factor is
        /// reported and dropped, and a group with a single factor is used directly.
        /// </summary>
        public Var alloc_mul(Var @out, List<Var> vars, Proc func, int ln)
        {
            Var var = null;
            Var ret;
            List<Var> consts = null;
            List<Var> names = null;
            List<Var> vars2 = null;

            consts = new List<Var>();
            names = new List<Var>();
            foreach (Var var_loopVariable in vars)
            {
                var = var_loopVariable;
                if (var == null)
                {
                    errors.Add(ln, "var is null");
                }
                else if (var.is_const)
                {
                    consts.Add(var);
                }
                else if (var.is_name)
                {
                    names.Add(var);
                }
                else if (var.is_abnormal)
                {
                    consts.Add(var);
                }
                else
                {
                    consts.Add(var);
                }
            }
            if (consts.Count == 0)
            {
                //namesのみ
                ret = alloc_mul_ex(@out, names, func, ln);
            }
            else if (names.Count == 0)
            {
                //constsのみ
                ret = alloc_mul_ex(@out, consts, func, ln);
            }
            else
            {
                vars2 = new List<Var>();
                if (consts.Count > 1)
                {
                    vars2.Add(alloc_mul_ex(null, consts, func, ln));
                }
                else
                    vars2.Add(consts[0]);
                if (names.Count > 1)
                {
                    vars2.Add(alloc_mul_ex(null, names, func, ln));
                }
                else
                    vars2.Add(names[0]);
                ret = alloc_mul_ex(@out, vars2, func, ln);
            }
            return ret;
        }
        /// <summary>
        /// Records that the group could not be lowered, with the Terms text and the group's own
        /// line, and yields null for the caller to pass on.
        /// </summary>
        public Var alloc_error(Terms terms)
        {
            errors.Add(terms.ln, string.Format("cannot allocate ({0})", terms));
            Var ret = null;
            return ret;
        }
        /// <summary>
        /// Reduces factors pairwise into a balanced tree. All nodes, the final one included, follow
        /// the logic-multiply setting.
        /// </summary>
        public Var alloc_mul_ex(Var @out, List<Var> vars, Proc func, int ln)
        {
            int i;
            AllocProc alloc_proc;
            List<Var> vars2 = null;
            Var result;
            Var out0 = null;
            alloc_proc = null;
            string the_op;
            Var varp = null;
            AllocProc alloc_proc0;
            bool use_logic_mul;

            if (vars.Count < 1)
            {
                errors.Add(ln, "multiply operand < 2");
                return null;
            }
            // One factor is returned as it is, without a step, and the target stays unwritten.
            if (vars.Count == 1)
            {
                return vars[0];
            }
            //２つ以上なら、２つごとにノードを作る
            while (vars.Count > 2)
            {
                // Example: factors a b c give t0 = a times b in the first round, then the final
                // step multiplies t0 by c into the target. The caller's list is cleared and
                // refilled with each round's results.
                vars2 = new List<Var>();
                for (i = 0; i < vars.Count; i = i + 2)
                {
                    if (i >= vars.Count - 1)
                    {
                        vars2.Add(vars[i]);
                    }
                    else
                    {
                        out0 = tmp_var(vars[i].proc);
                        alloc_proc = new AllocProc(out0, ln);
                        use_logic_mul = eiviron.use_logic_mul;
                        if (use_logic_mul == true)
                        {
                            the_op = "_mull";
                        }
                        else
                        {
                            the_op = "_mul";
                        }
                        alloc_proc.name = the_op;
                        alloc_proc.invars.Add(vars[i]);
                        alloc_proc.invars.Add(vars[i + 1]);
                        alloc_procs.Add(alloc_proc);
                        vars2.Add(out0);
                    }
                }
                vars.Clear();
                foreach (Var varp_loopVariable in vars2)
                {
                    varp = varp_loopVariable;
                    vars.Add(varp);
                }
            }
            // The target is made only now, from the proc of the first remaining factor.
            if (@out == null)
            {
                @out = tmp_var(vars[0].proc);
            }
            alloc_proc0 = new AllocProc(@out, ln);
            alloc_proc0.name = eiviron.use_logic_mul ? "_mull" : "_mul";
            alloc_proc0.invars.Add(vars[0]);
            if (vars.Count > 1)
                alloc_proc0.invars.Add(vars[1]);
            alloc_procs.Add(alloc_proc0);
            result = @out;
            return result;
        }
        /// <summary>
        /// Right-associative power: the first operand is raised to the power of the rest, which is
        /// lowered recursively without a target. Example: a ^ b ^ c gives t = _pow(b, c) and then
        /// target = _pow(a, t). The operators stored with the entries are not consulted, and no
        /// simplify pass runs, so a group var is passed on unchanged.
        /// </summary>
        public Var alloc_power(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            //ope_vars.var*ope_vars.ope.varを評価するれーちんぐ
            int i;
            AllocProc alloc_proc;
            List<OpeVar> ope_vars2 = null;
            Var right = null;
            Var ret;
            // A target is created up front even when one operand or none follows. For a single
            // operand the result is that operand's var, and the new temporary goes unused.
            if (@out == null)
            {
                @out = tmp_var(func);
            }

            if (ope_vars.Count < 1)
            {
                errors.Add(ln, string.Format("terms({0}) for power operation < 1", ope_vars.Count));
                ret = null;
            }
            else if (ope_vars.Count == 1)
            {
                @out = ope_vars[0].var;
                ret = @out;
            }
            else
            {
                if (ope_vars.Count > 2)
                {
                    ope_vars2 = new List<OpeVar>();
                    for (i = 1; i < ope_vars.Count; i++)
                    {
                        ope_vars2.Add(ope_vars[i]);
                    }
                    right = alloc_power(null, ope_vars2, func, ln);
                }
                else
                {
                    right = ope_vars[1].var;
                }
                alloc_proc = new AllocProc(@out, ln);
                alloc_proc.name = "_pow";
                alloc_proc.invars.Add(ope_vars[0].var);
                alloc_proc.invars.Add(right);  // 2^(3^4)=2^81
                alloc_procs.Add(alloc_proc);
                ret = @out;
            }
            return ret;
        }
        /// <summary>
        /// Pairwise reduction like alloc_add_sub_ex, except that every step gets the same name,
        /// ope_str. Example for _and with a b c: t0 = _and(a, b), then target = _and(t0, c). Fewer
        /// than two operands is reported and gives null with no steps.
        /// </summary>
        public Var alloc_logic_ope(Var @out, List<OpeVar> ope_vars, string ope_str, Proc func, int ln)
        {
            int i;
            AllocProc alloc_proc;
            List<OpeVar> ope_vars2 = null;
            Var ret = null;
            Var varp;
            OpeVar opv;
            AllocProc alloc_proc0;

            simplify(ope_vars, string.Format("function({0})", ope_str));

            if (ope_vars.Count < 2)
            {
                errors.Add(ln, string.Format("terms({1}) for logic operation({0}) < 2", ope_str, ope_vars.Count));
                return null;
            }
            //２つ以上なら、２つごとにノードを作る
            while (ope_vars.Count > 2)
            {
                ope_vars2 = new List<OpeVar>();
                for (i = 0; i < ope_vars.Count; i = i + 2)
                {
                    if (i >= ope_vars.Count - 1)
                    {
                        ope_vars2.Add(ope_vars[i]);
                    }
                    else
                    {
                        varp = tmp_var(ope_vars[i].var.proc);
                        alloc_proc = new AllocProc(varp, ln);
                        alloc_proc.name = ope_str;
                        alloc_proc.invars.Add(ope_vars[i].var);
                        alloc_proc.invars.Add(ope_vars[i + 1].var);
                        alloc_procs.Add(alloc_proc);
                        // The new entry keeps the left operand's operator.
                        ope_vars2.Add(new OpeVar(ope_vars[i].ope, varp));
                    }
                }
                // The caller's list is modified in place.
                ope_vars.Clear();
                foreach (OpeVar opv_loopVariable in ope_vars2)
                {
                    opv = opv_loopVariable;
                    ope_vars.Add(opv);
                }
            }
            if (@out == null)
            {
                @out = tmp_var(ope_vars[0].var.proc);
            }
            alloc_proc0 = new AllocProc(@out, ln);
            alloc_proc0.name = ope_str;
            alloc_proc0.invars.Add(ope_vars[0].var);
            alloc_proc0.invars.Add(ope_vars[1].var);
            alloc_procs.Add(alloc_proc0);
            ret = @out;
            return ret;
        }
        /// <summary>
        /// Emits one comparison step on the first two operands, named from the second operand's
        /// operator. sel 0 gives _eq, or _ne when inv is set; sel 1 gives _gt or _le; sel -1 gives
        /// _lt or _ge. Example: a and b under sel 1 with no inv become _gt(a, b). A count other
        /// than two is reported, and extra operands are not used.
        /// </summary>
        public Var alloc_comp_ope(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            AllocProc alloc_proc = null;
            Ope ope = null;
            string the_func = null;
            simplify(ope_vars, "function(comp)");
            if (ope_vars.Count != 2)
            {
                string ope_name;
                if (ope_vars.Count >= 2)
                    ope_name = ope_vars[1].ope.str;
                else
                    ope_name = "unknown";
                errors.Add(ln, string.Format("terms({0}) for compair operator({1}) should be 2", ope_vars.Count, ope_name));
            }
            if (@out == null)
            {
                //定数も生成しない。
                @out = tmp_var(ope_vars[0].var.proc);
            }
            ope = ope_vars[1].ope;
            int sel;
            sel = ope.sel;
            if (sel == 0)
            {
                string the_func0;
                if (ope.inv)
                    the_func0 = "_ne";
                else
                    the_func0 = "_eq";
                the_func = the_func0;
            }
            else if (sel == 1)
            {
                string the_func1;
                if (ope.inv)
                    the_func1 = "_le";
                else
                    the_func1 = "_gt";
                the_func = the_func1;
            }
            else if (sel == -1)
            {
                string the_func2;
                if (ope.inv)
                    the_func2 = "_ge";
                else
                    the_func2 = "_lt";
                the_func = the_func2;
            }
            alloc_proc = new AllocProc(@out, ln);
            alloc_proc.invars.Add(ope_vars[0].var);
            alloc_proc.invars.Add(ope_vars[1].var);
            alloc_proc.name = the_func;
            alloc_procs.Add(alloc_proc);
            Var ret = @out;
            return ret;
        }
        /// <summary>
        /// Lowers a conditional of the form cond ? then : else into one _if step, with the three
        /// operands in that order. The second and third operators must be "?" and ":". On a match,
        /// entries after the third are not used; on a mismatch both operator texts are reported and
        /// null is returned.
        /// </summary>
        public Var alloc_if_eq(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            AllocProc alloc_proc;
            string ope2;
            string ope11 = null;
            ope2 = null;
            alloc_proc = null;

            simplify(ope_vars, "function(if)");
            // The target is made before the operator check, so a rejected form can still leave a
            // temporary in vars.
            if (@out == null)
            {
                @out = tmp_var(ope_vars[0].var.proc);
            }
            string first_str;
            if (ope_vars != null && ope_vars.Count > 1)
                first_str = ope_vars[1].ope.str;
            else
                first_str = "none";
            ope11 = first_str;
            string second_str;
            if (ope_vars != null && ope_vars.Count > 2)
                second_str = ope_vars[2].ope.str;
            else
                second_str = "none";
            ope2 = second_str;
            if (ope11 != "?" || ope2 != ":")
            {
                errors.Add(ln, string.Format("illegal if operands. first({0}) should be '?' and second({1}) should be ':'", ope11, ope2));
                return null;
            }
            alloc_proc = new AllocProc(@out, ln);
            alloc_proc.name = "_if";
            alloc_proc.invars.Add(ope_vars[0].var);
            alloc_proc.invars.Add(ope_vars[1].var);
            alloc_proc.invars.Add(ope_vars[2].var);
            alloc_procs.Add(alloc_proc);
            Var ret = @out;
            return ret;
        }
        /// <summary>
        /// Assigns a right side to a left side after passing both through unstruct. Right entries
        /// are walked in order, and each one fills the next left entry. An entry produced by a step
        /// contributes each of that step's outputs in turn; an entry with no producing step gets a
        /// _let from itself. Filling stops once the left side runs out, so extra right values are
        /// dropped without a message, while left entries left over are reported. The left side is
        /// returned as the result.
        /// </summary>
        public Var alloc_let_ex(Var left_vars, Var right_vars, int ln)
        {
            int i;
            List<Var> left_vars2 = null;
            List<Var> right_vars2 = null;
            int j;
            AllocProc alloc_proc;
            AllocProc alloc_proc0;
            AllocProc pac = null;
            pac = null;
            alloc_proc0 = null;
            alloc_proc = null;

            if (left_vars != null)
            {
                List<Var> ret;
                ret = left_vars.unstruct();
                left_vars2 = ret;
            }
            if (right_vars != null)
            {
                List<Var> ret0;
                ret0 = right_vars.unstruct();
                right_vars2 = ret0;
            }
            j = 0;
            if (left_vars2 != null && right_vars2 != null)
            {
                for (i = 0; i < right_vars2.Count; i++)
                {
                    if (j >= left_vars2.Count)
                        break;
                    pac = right_vars2[i].alloc_proc;
                    if (right_vars2[i].alloc_proc != null)
                    {
                        foreach (Var outvar0 in pac.outvars)
                        {
                            if (j >= left_vars2.Count)
                                break;
                            // A temporary output is passed to copy with the left variable instead
                            // of emitting a step; a named output is assigned through a _let step.
                            if (outvar0.is_tmp == true)
                            {
                                int idx1 = j++;

                                outvar0.copy(left_vars2[idx1]);
                            }
                            else
                            {
                                alloc_proc0 = new AllocProc(left_vars2[j++], ln);
                                alloc_proc0.name = "_let";
                                alloc_proc0.invars.Add(outvar0);
                                alloc_procs.Add(alloc_proc0);
                            }
                        }
                    }
                    else
                    {
                        alloc_proc = new AllocProc(left_vars2[j++], ln);
                        alloc_proc.name = "_let";
                        alloc_proc.invars.Add(right_vars2[i]);
                        alloc_procs.Add(alloc_proc);
                    }
                }
            }
            // The count error takes precedence; otherwise a missing side is reported as an illegal
            // form.
            if (left_vars2 != null && j < left_vars2.Count)
            {
                errors.Add(ln, string.Format("var counts not match for '=' operator. left({0}), right({1})", left_vars2.Count, left_vars2.Count - j));
            }
            else if (left_vars2 == null || right_vars2 == null)
            {
                errors.Add(ln, "illegal form");
            }
            Var ret1;
            ret1 = left_vars;
            return ret1;
        }
        /// <summary>
        /// Chained assignment is right-associative: for a = b = c, the tail b = c is lowered first
        /// and returns b, which is then assigned to a. Each level returns its left side from
        /// alloc_let_ex, so the target passed in is handed down but never written.
        /// </summary>
        public Var alloc_let(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            int i;
            Var left_vars = null;
            Var rigth_vars = null;
            List<OpeVar> ope_vars2 = null;

            left_vars = ope_vars[0].var;
            if (ope_vars.Count == 2)
            {
                rigth_vars = ope_vars[1].var;
            }
            else
            {
                ope_vars2 = new List<OpeVar>();
                for (i = 1; i < ope_vars.Count; i++)
                {
                    ope_vars2.Add(ope_vars[i]);
                }
                rigth_vars = alloc_let(@out, ope_vars2, func, ln);
            }
            @out = alloc_let_ex(left_vars, rigth_vars, ln);
            Var ret = @out;
            return ret;
        }
        /// <summary>
        /// Builds a group without emitting steps: the target, or a new temporary, gets a fresh vars
        /// list holding each operand's var in order, replacing any list it had. alloc_func spreads
        /// such groups into arguments, and simplify reduces them to their first member. An empty
        /// operand list gives null.
        /// </summary>
        public Var alloc_comma(Var @out, List<OpeVar> ope_vars, Proc func, int ln)
        {
            OpeVar o = null;
            if (ope_vars.Count == 0)
            {
                return null;
            }
            else
            {
                if (@out == null)
                {
                    @out = tmp_var(ope_vars[0].var.proc);
                }
                @out.vars = new List<Var>();
                foreach (OpeVar o_loopVariable in ope_vars)
                {
                    o = o_loopVariable;
                    @out.vars.Add(o.var);
                }
            }
            //相互代入になる可能性があるのでletと分ける
            Var ret = @out;
            return ret;
        }
        //エラー表示
        public static void error(string message)
        {
        }
        /// <summary>
        /// Looks for a procedure by name among this procedure's direct children, then repeats the
        /// search from the parent, which covers siblings and the children of each ancestor.
        /// Grandchildren are not searched and the first match wins. The result is null when no
        /// level up to the root has a match.
        /// </summary>
        public Proc search(string name)
        {
            Proc func = null;

            foreach (Proc func_loopVariable in children)
            {
                func = func_loopVariable;
                if (func.name == name)
                {
                    return func;
                }
            }
            if (parent != null)
            {
                return parent.search(name);
            }
            return null;
        }
        //constの集約
        public static List<string> gather_const(List<string> var_list)
        {
            int i;
            string targ;
            string token;
            int stat;
            List<string> var_out;
            Regex r, r1, r2, r3, r4, r5, r6, r7, r8;

            //英小文字Eは小数を表す
            //EAはE+Aの和
            // EA, E+A, E - A は（E + A）として処理する
            r = new Regex("^[0-9]+$");
            // 数字+eなら終わり
            r5 = new Regex("^[0-9]+[eEdDbB]$");
            //1.2e10
            r6 = new Regex("^[0-9]+[eEdDbB][0-9]+$");
            //1.2e10c
            r7 = new Regex("^[0-9]+[eEdDbB][0-9]+c$");

            //1.3c
            r3 = new Regex("^[0-9]+[cC]$");
            //英字 e d b $
            r4 = new Regex("^[eEdDbB]$");
            //英字 c
            r8 = new Regex("^[cC]$");
            //英数字 +-
            r1 = new Regex("^[\\+\\-]$");
            r2 = new Regex(@"^\.$");  // \. = "."

            targ = "";  //数値の文字列
            var_out = new List<string>();

            // A sign in state 0 is held and glued to a following number, so a - 1 comes out as a
            // and -1. A sign before a non-number is flushed as its own token.
            stat = 0;
            i = 0;
            while (true)
            {
                if (i < var_list.Count)
                    token = var_list[i];
                else
                    token = "$";
                if (token == "$")
                    break;
                switch (stat)
                {
                    case 0:
                        if (r1.IsMatch(token))//数値 + か -
                        {
                            targ = targ + token;
                            i++;
                        }
                        else if (r2.IsMatch(token))//数値 + . 終わり
                        {
                            targ = targ + token;
                            i++;
                            stat = 2;
                        }
                        else if (r.IsMatch(token))//数値 　数値終わり
                        {
                            targ = targ + token;
                            i++;
                            stat = 1;
                        }
                        else if (r5.IsMatch(token))//1e 　1以外も条件を見て処理する
                        {
                            targ = targ + token;
                            i++;
                            stat = 3;
                        }
                        else if (r3.IsMatch(token) || r6.IsMatch(token) || r7.IsMatch(token))
                        {
                            targ = targ + token;
                            i++;
                            var_out.Add(targ);
                            targ = "";
                            stat = 0;
                        }
                        else
                        {
                            if (targ != "")
                                var_out.Add(targ);
                            targ = token;
                            i++;
                            var_out.Add(targ);  //等号とかポイントとか
                            targ = "";
                        }
                        break;
                    // Anything but a point ends the integer; the token is not consumed and is read
                    // again in state 0.
                    case 1:
                        if (r2.IsMatch(token))//数値 . (数値) 数値と数値の間に． 	2 . 3
                        {
                            targ = targ + token;
                            i++;
                            stat = 2;
                        }
                        else
                        {
                            var_out.Add(targ);
                            targ = "";
                            stat = 0;
                        }
                        break;
                    case 2:
                        if (r.IsMatch(token) || r3.IsMatch(token) || r6.IsMatch(token) || r7.IsMatch(token))
                        {
                            targ = targ + token;
                            i++;
                            var_out.Add(targ);
                            targ = "";
                            stat = 0;
                        }
                        else if (r5.IsMatch(token))
                        {
                            targ = targ + token;
                            i++;
                            stat = 3;
                        }
                        else
                        {
                            var_out.Add(targ + "/*?*/");//.が不要
                            targ = "";
                            stat = 0;
                        }
                        break;
                    case 3:
                        if (r1.IsMatch(token))
                        {
                            targ = targ + token;
                            i++;
                        }
                        else if (r.IsMatch(token) || r3.IsMatch(token))
                        {
                            targ = targ + token;
                            i++;
                            var_out.Add(targ);
                            targ = "";
                            stat = 0;
                        }
                        else
                        {
                            // An exponent letter with no digits after it gets 0 appended, and the
                            // token is read again. Example: 2e followed by x gives 2e0, then x.
                            targ = targ + "0";  //ans
                            var_out.Add(targ);
                            targ = "";
                            stat = 0;
                        }
                        break;
                }
            }
            // A number still being built when the list ends is flushed here, so x = 2 gives x, =
            // and 2.
            if (targ != "")
            {
                var_out.Add(targ);
            }
            return var_out;
        }

        /// <summary>
        /// Collects one argument list starting at *index. Parentheses only track nesting and are
        /// not copied, each comma becomes an empty-string separator, and other tokens are copied.
        /// It stops after the token that brings nesting back to zero and leaves *index just past
        /// it. Example: ( a , b ) read from 0 gives a, "", b with *index at 5. If the first token
        /// is not "(", that token alone is returned and *index moves by one; unbalanced parentheses
        /// read to the end.
        /// </summary>
        public static unsafe List<string> set_vars(string[] tokens, int* index)
        {
            int nest;
            List<string> ret = null;

            ret = new List<string>();
            nest = 0;
            while(*index < tokens.Length)
            {
                if (tokens[*index] == "(")
                    nest++;
                else if (tokens[*index] == ")")
                    nest--;
                else if(tokens[*index] == ",")
                {
                    ret.Add("");
                }
                else
                {
                    ret.Add(tokens[*index]);
                }
                if (nest <= 0)
                {
                    *index = *index + 1;
                    break;
                }
                *index = *index + 1;
            }
            return ret;
        }
    }
}
