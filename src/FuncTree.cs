/*
 * Holds one function of a parsed program as a node in a tree of nested functions, and lowers its
 * expression terms into a flat list of AllocFT nodes, each a named operation with input and output
 * LinkFT links, creating numbered temporary links for intermediate values. alloc_term dispatches
 * on the kind of term; grouped terms go through alloc_terms, which picks a lowering method from
 * the group's precedence level, and operand lists are folded pairwise into binary nodes. Nodes,
 * links and diagnostics accumulate in this tree's alloc_fts, links and errors. Once the nodes
 * exist, make_ioports derives the function's ports from them, rec_check walks calls through search
 * to report recursion, and disp prints the result. Other helpers clean source text into logical
 * lines, and two static ones regroup tokens into numeric constants and argument lists.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text.RegularExpressions;

namespace BELVIFEN
{
	/// <summary>
	/// Each instance is one function scope: parent and children form the nesting used by search.
	/// The alloc_* methods always append to this instance's own lists, and their func argument is
	/// used only to tag the temporary links they create.
	/// </summary>
	public class FuncTree
	{
		/// <summary>
		/// Function name, compared by search and rec_check; the constructor leaves it null.
		/// </summary>
		public string name;
		public int level;
		/// <summary>
		/// Filled by make_ioports with names that some node reads but no node writes.
		/// </summary>
		public List<LinkFT> inports;
		/// <summary>
		/// Filled by make_ioports; its count is what outcnt reports for a call to this function.
		/// </summary>
		public List<LinkFT> outports;
		/// <summary>
		/// Enclosing function, or null at the top; search climbs through it.
		/// </summary>
		public FuncTree parent;
		public List<FuncTree> children;
		/// <summary>
		/// Operation nodes produced by the alloc_* methods, in the order they were appended.
		/// </summary>
		public List<AllocFT> alloc_fts;
		public Terms root_terms;
		/// <summary>
		/// Every link created for this function, named or temporary; get_link_ft looks names up
		/// here so each name maps to one LinkFT.
		/// </summary>
		public List<LinkFT> links;
		/// <summary>
		/// Counter behind temporary link names; it only grows, so _tmp_ names never repeat within
		/// one instance.
		/// </summary>
		public int tmp_idx;
		/// <summary>
		/// Its use_logic_mul flag selects _mull over _mul in alloc_mul_ex.
		/// </summary>
		public Eiviron eiviron;
		public IndentedList list;
		/// <summary>
		/// Diagnostics sink; lowering reports problems here and usually carries on.
		/// </summary>
		public Errors errors;
		/// <summary>
		/// Source line of the function, used when rec_check reports recursion.
		/// </summary>
		public int line_idx;

		/// <summary>
		/// Starts with empty lists and both counters at zero; name and parent are not set here, so
		/// the caller must assign them before search or rec_check is used.
		/// </summary>
		public FuncTree(int line_idx, Eiviron eiviron, Errors errors, IndentedList list)
		{

		    inports = new List<LinkFT>();
		    outports = new List<LinkFT>();
		    children = new List<FuncTree>();;
		    alloc_fts = new List<AllocFT>();
		    root_terms = new Terms(null, -1);
		    links = new List<LinkFT>();

		    
		    this.eiviron = eiviron;
		    this.errors = errors;
		    this.list = list;

		    this.line_idx = line_idx;
		    level = 0;
		    tmp_idx = 0;
		}

		/// <summary>
		/// Turns raw source text into logical lines: block comments are removed first, then lines
		/// are split, carriage returns dropped, tabs expanded, line comments and trailing spaces
		/// cut, and lines ending in a continuation character joined with the next.
		/// </summary>
		private string[] uniform_lines(string source)
		{
		    string[] lines = null;

		    string line = null;
		    string line0 = null;

		    line0 = source;
		    for(;;){
		        // Each pass removes one comment, and the search restarts from the front because
		        // the string has changed.
		        int start = line0.IndexOf("/*");
		        if(start < 0){ break; }

		        int end = line0.IndexOf("*/");
		        // An unclosed comment drops all text from its opening to the end of the source.
		        if(end < 0){
		            line0 = line0.Substring(0, start);
		            break;
		        }
		        else if(end < start){
		            line0 = line0.Substring(0, end) + line0.Substring(end + 2, line0.Length - end - 2);
		            continue;
		        }
		        if(start >= 0 && start < end){
		            line0 = line0.Substring(0, start) + line0.Substring(end + 2, line0.Length - end - 2);
		        }

		    }

		    // Splitting only now lets a block comment spanning several lines vanish together with
		    // the line breaks inside it.
		    lines = line0.Split('\n');

		    int j = 0;
		    for(int i=0; i<lines.Length; i++){
		        // Only truly empty entries are skipped here; an entry holding just '\r' becomes an
		        // empty string below and is kept.
		        if(lines[i].Length <= 0){ continue; }

		        int k = 0;
		        line = "";
		        for(k=0; k < lines[i].Length; k++){
		            if(lines[i][k] == '\r'){ continue;  }
		            if(lines[i][k] == '\t'){
		                // A tab pads with spaces up to the next multiple of Module1.bp, counted
		                // from the expanded width. With bp = 4, a tab at column 1 adds 3 spaces.
		                for(int l = line.Length % Module1.bp; l < Module1.bp; l++){
		                    line = line + " ";
		                }
		            }
		            else{
		                line = line + lines[i][k];
		            }
		        }

		        k = line.IndexOf("//");
		        // Only a '//' in column 0 drops the line; an indented one leaves its leading
		        // spaces, which the trim below reduces to a single space.
		        if(k == 0){ continue; }
		        if(k > 0){
		            // The cut keeps characters 0..k-1, so only "//" and what follows it are
		            // dropped.
		            line = line.Substring(0, k);
		        }

		        // Trailing spaces go, but one character always stays, so an all-space line becomes
		        // one space rather than empty.
		        while(line.Length > 1 && line[line.Length-1] == ' '){
		            line = line.Substring(0, line.Length-1);
		        }

		        // Kept lines are packed toward the front in place, and the array is then cut
		        // to the j kept lines.
		        lines[j] = line;
		        j++;
		    }
		    Array.Resize(ref lines, j);

		    Regex reg = new Regex("[,(=.]");

		    for(int i = 0; i < lines.Length; i++){
		        // A line ending in ',', '(', '=' or '.' continues on the next line: the two are
		        // joined and the rest shift up by one. The last entry has no next line to join.
		        if(i + 1 < lines.Length && lines[i].Length > 0 && reg.IsMatch(lines[i].Substring(lines[i].Length-1,1)) ){
		            // The pieces are joined with no space between them, so 'f(a,' and 'b)' become
		            // 'f(a,b)'.
		            lines[i] = lines[i] + lines[i+1];
		            for(int j0 = i+1; j0 < lines.Length - 1; j0++){
		                lines[j0] = lines[j0+1];
		            }
		            Array.Resize(ref lines, lines.Length - 1);
		            // Together with the loop's i++, this checks the joined line again, so a
		            // third continuation line is joined too.
		            i = i - 1;
		        }
		    }
		    return lines;
		}

		/// <summary>
		/// Builds one logical line from source starting at idx, pulling in following lines while
		/// the text so far ends in ',', '(', '=' or '.'. idx moves forward once for each
		/// continuation line read and may also be moved by Module1.decom1.
		/// </summary>
		private string uniform_line(string[] source, ref int idx)
		{
		    string line = null;

		    string lin = null;

		    line = "";
		    Regex regulus = new Regex("[\\,\\(\\=\\.]");

		    bool first = false;
		    do{
		        // first is false only on the first pass, so the starting line is read at idx
		        // itself and every later pass moves to the next line.
		        if(first){ idx++; }
		        // Running off the end stops with what has been gathered; after a continuation this
		        // leaves idx at source.Length.
		        if(idx >= source.Length){ break; }
		        lin = source[idx];
		        // In a do-while, continue jumps to the condition: an empty first line ends the
		        // call with an empty result, while an empty line after a continuation is skipped.
		        if(lin.Length == 0){ continue; }

		        if(first){
		            // Continuation lines lose their indentation and are joined with exactly one
		            // space, so 'f(a,' and '    b)' give 'f(a, b)'.
		            while(lin.IndexOf(" ") == 0){
		                lin = lin.Substring(1, lin.Length - 1);
		            }
		            lin = " " + lin;
		        }

		        for(;;){
		            int start = lin.IndexOf("/*");
		            if(start < 0){ break; }
		            if(start > 0){
		                line = line + lin.Substring(0, start);
		            }
		            lin = Module1.decom1(lin, source, ref idx);
		        }

		        line = line + lin;

		        // Cutting after the join means a '//' ends the text taken from this line; if what
		        // remains ends in a continuation character, the loop still reads on.
		        int i = line.IndexOf("//");
		        if(i >= 0){
		            if(i != 0){
		                line = line.Substring(0, i);
		            }
		            else{
		                line = "";
		            }
		        }
		        while(line.Length > 1 && line[line.Length-1] == ' '){
		            line = line.Substring(0, line.Length-1);
		        }
		        first = true;
		    }while(line.Length > 0 && regulus.IsMatch(line.Substring(line.Length - 1, 1)));

		    return line;
		}


		/// <summary>
		/// Walks the called functions depth first. alloc_names gathers every name on the current
		/// path, and a name is removed again once its calls have been walked. The error goes to this
		/// tree's own errors, not to the compile_errors argument.
		/// </summary>
		public bool rec_check(List<string> alloc_names, IndentedList list, Errors compile_errors)
		{
		    if(this == null){ return false; }

		    // A name already on the path means the walk came back to it. The error is filed at
		    // this function's line, and names are not removed on the way out, so alloc_names then
		    // holds the path that closed the loop.
		    if(alloc_names.Contains(name)){
		        errors.Add(line_idx, String.Format("{0} called recursivly", name));
		        return true;
		    }
		    alloc_names.Add(name);
		    foreach(AllocFT alloc_ft in alloc_fts){
		        // A call to a function of the same name is skipped, so direct self-calls are not
		        // reported by this check.
		        if(alloc_ft.name == name){ continue; }
		        // search returns null for a function that is not user-defined, such as a std_funcs
		        // entry, and such a call is skipped.
		        FuncTree callee = search(alloc_ft.name);
		        // Callees are resolved from this node's scope, and a true result stops the whole
		        // walk at once.
		        if(callee != null && callee.rec_check(alloc_names, list, errors)){
		            return true;
		        }
		    }
		    alloc_names.Remove(name);
		    return false;
		}

		/// <summary>
		/// Renders a Terms group as text: one header with level, line and dangling operator, then
		/// one indented line per term through disp_term, which recurses back here for nested
		/// groups.
		/// </summary>
		public string disp_terms(Terms terms, int level)
		{
		    string str = null;

		    string dandl = null;

		    if(terms.dangling == null){ dandl = "none"; }
		    else { dandl = terms.dangling.str; }

		    str = String.Format("terms: level({0}), line({1}), dangling({2})\r\n", terms.level, terms.ln, dandl);

		    foreach(Term term in terms.terms){
		        str = str + String.Format("{0}term: {1}\r\n", Uty.space_str(level), disp_term(term, level+1));
		    }
		    return str;
		}

		public string disp_term(Term term, int level)
		{
		    string str = null;
		    string s0 = null;

		    if(term.ope == null){ s0 = ""; }
		    else{ s0 = term.ope.str + " "; }

		    // A link term prints through Term's own string form; a term with none of the three
		    // parts checked here yields null, which String.Format prints as empty.
		    if(term.link != null){
		        str = String.Format("{0}{1}", s0, term);
		    }
		    else if(term.ope_term != null){
		        // A unary term prints its operator directly before its operand, e.g. '-x'.
		        str = s0 + String.Format("{0}{1}", term.ope_term.ope.str, disp_term(term.ope_term.term, level));
		    }
		    else if(term.terms != null){
		        str = s0 + disp_terms(term.terms, level);
		    }
		    else {
		        str = null;
		    }
		    return str;
		}

		/// <summary>
		/// Produces an indented dump of this function and, one level deeper, of each child: header,
		/// inports, outports, then each node in the form '( outs ) = name( ins )', e.g. '( _tmp_0 )
		/// = _add( a b )'.
		/// </summary>
		public string disp(int level)
		{
		    string str = null;

		    str = String.Format("{0}func({1}): level({2})\r\n{0}", Uty.space_str(level), name, this.level);
		    str = str + "   inports: ";
		    foreach(LinkFT inport in inports){
		        str = str + inport.name + " ";
		    }
		    str = str + String.Format("\r\n{0}  outports: ", Uty.space_str(level));
		    foreach(LinkFT outport in outports){
		        str = str + outport.name + " ";
		    }

		    str = str + "\r\n";
		    foreach(AllocFT ft in alloc_fts){
		        str = str + Uty.space_str(level) + "( ";
		        foreach(LinkFT outport in ft.outlinks){
		            str = str + outport.name + " ";
		        }
		        str = str + ") = " + ft.name + "( ";
		        foreach(LinkFT inport in ft.inlinks){
		            str = str + inport.name + " ";
		        }
		        str = str + ")\r\n";
		    }

		    foreach(FuncTree func in children){
		        str = str + func.disp(level+1);
		    }
		    return str;
		}

		/// <summary>
		/// Derives the function's ports from its nodes and appends them to inports and outports
		/// without clearing them, so it needs the nodes already lowered, and a second call would
		/// add duplicates.
		/// </summary>
		public void make_ioports()
		{
		    List<LinkFT> ins = null;
		    List<LinkFT> outs = null;

		    LinkFT linkft0 = null;
		    LinkFT linkft1 = null;
		    LinkFT linkft2 = null;
		    AllocFT allocft0 = null;
		    LinkFT linkft3 = null;
		    LinkFT linkft4 = null;
		    LinkFT linkft5 = null;
		    LinkFT linkft6 = null;
		    LinkFT linkft7 = null;

		    ins = new List<LinkFT>();
		    outs = new List<LinkFT>();

		    // First pass: distinct input and distinct output links over all nodes, compared by
		    // name, keeping the first LinkFT seen for each.
		    foreach(AllocFT allocft in alloc_fts){
		        allocft0 = allocft;
		        foreach(LinkFT inport0 in allocft.inlinks){
		            linkft0 = inport0;
		            bool found0 = false;
		            foreach(LinkFT inport in ins){
		                linkft1 = inport;
		                if(linkft1 != null && linkft0 != null && linkft1.name == linkft0.name){ found0 = true; }
		            }
		            if(!found0){
		                ins.Add(linkft0);
		            }
		        }

		        foreach(LinkFT outport0 in allocft.outlinks){
		            linkft2 = outport0;
		            bool found1 = false;
		            foreach(LinkFT outport in outs){
		                linkft3 = outport;
		                if(linkft3 != null && linkft2 != null && linkft3.name == linkft2.name){ found1 = true; }
		            }
		            if(!found1){
		                outs.Add(linkft2);
		            }
		        }
		    }


		    // An input becomes an inport only when no node writes it; any link whose is_name is
		    // false starts as found and is always left out.
		    foreach(LinkFT inport in ins){
		        linkft4 = inport;
		        if(linkft4 == null){ continue; }
		        bool found2 = !linkft4.is_name;
		        foreach(LinkFT outport in outs){
		            linkft5 = outport;
		            if(linkft5 != null && linkft4 != null && linkft5.name == linkft4.name){ found2 = true; }
		        }
		        if(!found2){
		            inports.Add(linkft4);
		        }

		    }

		    // An output becomes an outport only when no node reads it. Example: nodes x = f(a) and
		    // y = g(x) give ins {a, x} and outs {x, y}, hence inports [a] and outports [y]; x is
		    // neither.
		    foreach(LinkFT outport in outs){
		        linkft6 = outport;
		        bool found3 = false;
		        foreach(LinkFT inport in ins){
		            linkft7 = inport;
		            if(linkft7 != null && linkft6 != null && linkft7.name == linkft6.name){ found3 = true; }
		        }
		        if(!found3){
		            outports.Add(linkft6);
		        }
		    }
		}

		/// <summary>
		/// Returns the one LinkFT for a name, creating and registering it on first use.
		/// int_str.level is taken as the line, and an existing link has its line_idx overwritten,
		/// so it records the latest lookup.
		/// </summary>
		public LinkFT get_link_ft(IntStr int_str)
		{
		    LinkFT link_ft = null;

		    link_ft = null;
		    LinkFT linkft0 = null;
		    foreach(LinkFT linkft in links){
		        linkft0 = linkft;
		        if(linkft0.name == int_str.str){
		            linkft0.line_idx = int_str.level;
		            return linkft0;
		        }
		    }

		    link_ft = new LinkFT(int_str.str);
		    link_ft.line_idx = int_str.level;
		    link_ft.is_tmp = false;
		    links.Add(link_ft);
		    return link_ft;
		}

		/// <summary>
		/// Same lookup by bare name, but an existing link keeps its line_idx and a new one gets -1.
		/// </summary>
		public LinkFT get_link_ft(string name)
		{
		    LinkFT link_ft = null;

		    link_ft = null;
		    LinkFT linkft0 = null;
		    foreach(LinkFT linkft in links){
		        linkft0 = linkft;
		        if(linkft0.name == name){
		            return linkft0;
		        }
		    }

		    link_ft = new LinkFT(name);
		    link_ft.line_idx = -1;
		    link_ft.is_tmp = false;
		    links.Add(link_ft);
		    return link_ft;
		}


		/// <summary>
		/// Creates a fresh intermediate link named from tmp_idx (_tmp_0, _tmp_1, and so on per
		/// instance), marks it temporary, registers it in links and tags it with the given line and
		/// function.
		/// </summary>
		public LinkFT tmp_link(int line_idx, FuncTree func)
		{
		    LinkFT link_ft = null;

		    link_ft = null;
		    link_ft = new LinkFT(String.Format("_tmp_{0}", tmp_idx), line_idx);
		    link_ft.is_tmp = true;
		    tmp_idx++;
		    links.Add(link_ft);
		    link_ft.line_idx = line_idx;
		    link_ft.func = func;
		    return link_ft;
		}

		/// <summary>
		/// Lowers one term and returns the link that carries its value. With out0 given, the value
		/// goes into out0 where the branch supports it; with null, a temporary is made or an
		/// existing link is returned as it is. The checks run in a fixed order, so a term with
		/// several parts set is lowered by the first one.
		/// </summary>
		public LinkFT alloc_term(LinkFT out0, Term term, int line_idx)
		{
		    if(term == null){
		        return null;
		    }
		    else if(term.ope_term != null){
		        return alloc_ope_term(out0, term.ope_term, line_idx, null);
		    }
		    else if(term.terms != null){
		        return alloc_terms(out0, term.terms, line_idx, null);
		    }
		    else if(term.func_alloc != null){
		        return alloc_func(out0, term.func_alloc);
		    }
		    else if(term.link != null){
		        return alloc_link(out0, term.link);
		    }
		    else{
		        return null;
		    }
		}

		/// <summary>
		/// With no target the link itself is the value and no node is added; with a target, a
		/// one-input node named 'let' copies link into out0.
		/// </summary>
		public LinkFT alloc_link(LinkFT out0, LinkFT link)
		{
		    AllocFT alloc = null;
		    if(out0 == null){
		      return link;
		    }

		    alloc = new AllocFT(out0, link.line_idx);
		    alloc.name = "let";
		    alloc.inlinks.Add(link);
		    alloc_fts.Add(alloc);
		    return out0;
		}

		/// <summary>
		/// Lowers a group of operands joined by operators of one precedence level. Each operand is
		/// lowered with no target so it gets its own link, problems are reported per operand, and
		/// the list of operator and link pairs goes to the method for the group's level.
		/// </summary>
		public LinkFT alloc_terms(LinkFT out0, Terms terms, int line_idx, FuncTree func)
		{
		    List<OpeLink> ope_links = null;

		    Term term = null;
		    Ope ope = null;
		    LinkFT temp = null;

		    ope_links = new List<OpeLink>();

		    foreach(Term term0 in terms.terms){
		        term = term0;
		        ope = term.ope;
		        temp = alloc_term(null, term, line_idx);
		        // Operators above level 12 are reported, but the operand is still added to the
		        // list.
		        if(ope != null && ope.level > 12){
		            string opes;
		            if(ope == null){ opes = "null"; }
		            else { opes = ope.str; }
		            errors.Add(line_idx, String.Format("illegal operator({0})", opes));
		        }
		        else if(temp == null || temp.is_abnormal){
		            // An abnormal temporary link passes without a report; only non-temporary ones
		            // are named in an error.
		            if(temp != null){
		                if(!temp.is_tmp){ errors.Add(line_idx, String.Format("illegal link({0})", temp.name)); }
		            }
		            else{
		                errors.Add(line_idx, "null link detected");
		            }
		        }
		        ope_links.Add(new OpeLink(ope, temp));
		    }

		    int cnt = terms.terms.Count;

		    if(ope_links.Count > 1){
		        // terms.level minus 2 picks the method, e.g. level 9 gives case 7, add and
		        // subtract; levels 2 to 11 are covered, and any other level falls through to
		        // alloc_error.
		        switch(terms.level - 2){
		        case 0:
		            return alloc_comma(out0, ope_links, line_idx, func);
		        case 1:
		            return alloc_let(out0, ope_links, line_idx, func);
		        case 2:
		            return alloc_if_eq(out0, ope_links, line_idx, func);
		        case 3:
		            return alloc_logic_ope(out0, ope_links, "_or", line_idx, func);
		        case 4:
		            return alloc_logic_ope(out0, ope_links, "_exor", line_idx, func);
		        case 5:
		            return alloc_logic_ope(out0, ope_links, "_and", line_idx, func);
		        case 6:
		            return alloc_comp_ope(out0, ope_links, line_idx, func);
		        case 7:
		            return alloc_add_sub(out0, ope_links, line_idx, func);
		        case 8:
		            return alloc_mul_div(out0, ope_links, line_idx, func);
		        case 9:
		            return alloc_power(out0, ope_links, line_idx, func);
		        }
		    }

		    // A single-operand group is reported and then, like an unmatched level, ends in
		    // alloc_error, which returns null.
		    if(ope_links.Count < 2){
		        errors.Add(line_idx, String.Format("terms count({0}) < 2", ope_links.Count));
		    }

		    return alloc_error(terms);
		}

		/// <summary>
		/// Number of results a call to func_name yields. A user function found by search wins over
		/// a std_funcs entry of the same name, and -1 means neither exists; for a user function
		/// this is its outports count, which stays 0 until its outports are filled.
		/// </summary>
		public int outcnt(string func_name)
		{
		    FuncTree ft = null;
		    ft = search(func_name);
		    if(ft != null){
		        return ft.outports.Count;
		    }
		    for(int i=0; i < Uty.std_funcs.Length; i++){
		        if(Uty.std_funcs[i].name == func_name){
		            return Uty.std_funcs[i].outvar_names.Count;
		        }
		    }
		    return -1;
		}

		/// <summary>
		/// Same lookup as outcnt, returning the inports count or the invar_names count.
		/// </summary>
		public int incnt(string func_name)
		{
		    FuncTree ft = null;

		    ft = search(func_name);
		    if(ft != null){
		        return ft.inports.Count;
		    }
		    for(int i=0; i < Uty.std_funcs.Length; i++){
		        if(Uty.std_funcs[i].name == func_name){
		            return Uty.std_funcs[i].invar_names.Count;
		        }
		    }
		    return -1;
		}

		/// <summary>
		/// Lowers a call. The result link defaults to a new temporary; a single-result function
		/// writes it directly, while a multi-result function writes fresh temporaries gathered into
		/// out0.links, making out0 a bundle for '=' or simplify to unpack.
		/// </summary>
		public LinkFT alloc_func(LinkFT out0, FuncAlloc func_alloc)
		{
		    AllocFT alloc = null;
		    alloc = null;

		    if(out0 == null){
		        out0 = tmp_link(func_alloc.ln, this);
		    }

		    alloc = new AllocFT(func_alloc.ln);
		    alloc.name = func_alloc.name;

		    
		    int cnt = outcnt(func_alloc.name);

		    LinkFT out1 = null;

		    if(cnt == 1){
		        alloc.outlinks.Add(out0);
		    }
		    else if(cnt > 1){
		        out0.links = new List<LinkFT>();
		        for(int i = 0; i < cnt; i++){
		            out1 = tmp_link(func_alloc.ln, this);
		            alloc.outlinks.Add(out1);
		            out0.links.Add(out1);
		        }
		    }
		    else{
		        // A count of 0 or -1 lands here, so a user function whose outports are still empty
		        // is reported as not found; the node is added anyway.
		        errors.Add(func_alloc.ln, String.Format("function({0}) not found", func_alloc.name));
		    }
		    

		    LinkFT alloc0 = null;

		    cnt = incnt(func_alloc.name);
		    // Arguments are lowered left to right, each into its own link, and become the node's
		    // inputs in that order.
		    foreach(Term in0 in func_alloc.terms.terms){
		        alloc0 = alloc_term(null, in0, func_alloc.ln);
		        alloc.inlinks.Add(alloc0);
		    }
		    alloc_fts.Add(alloc);
		    return out0;
		}

		/// <summary>
		/// Lowers a unary operator into a one-input node named after it; '+' adds no node and
		/// lowers its operand straight into out0.
		/// </summary>
		public LinkFT alloc_ope_term(LinkFT out0, OpeTerm ope_term, int line_idx, FuncTree func)
		{
		    AllocFT alloc = null;

		    Ope ope = null;
		    Term term = null;
		    LinkFT rlt = null;
		    LinkFT right = null;

		    alloc = null;

		    ope = ope_term.ope;
		    term = ope_term.term;
		    if(ope.str == "+"){
		        rlt = alloc_term(out0, term, line_idx);
		        return rlt;
		    }

		    // A double negation cancels before the operand is lowered: -(-x) is lowered as x into
		    // out0, so no allocation is made for the inner '-'.
		    if(ope.str == "-" && term.ope_term != null && term.ope_term.ope.str == "-"){
		        return alloc_term(out0, term.ope_term.term, line_idx);
		    }
		    // The operand is lowered before out0 is defaulted, so its temporaries are numbered
		    // ahead of the result's.
		    right = alloc_term(null, term, line_idx);

		    if(out0 == null){
		        out0 = tmp_link(line_idx, func);
		    }
		    alloc = new AllocFT(out0, line_idx);
		    alloc.inlinks.Add(right);
		    if(ope.str == "-"){
		        if(term.ope_term != null && term.ope_term.ope.str == "-"){
		            return alloc_term(out0, term.ope_term.term, line_idx);
		        }
		        else{
		            alloc.name = "_neg";
		        }
		    }
		    else if(ope.str == "!"){
		        alloc.name = "_not";
		    }
		    else if(ope.str == "!!"){
		        alloc.name = "_notnot";
		    }
		    else if(ope.str == "-!"){
		        alloc.name = "_signot";
		    }
		    else if(ope.str == "-!!"){
		        alloc.name = "_signotnot";
		    }
		    else{
		        // An unknown operator is reported but still gets a node, named with a descriptive
		        // text.
		        alloc.name = String.Format("unary_operator({0})", ope.str);
		        errors.Add(line_idx, String.Format("unary operator({0}) not proper", ope.str));
		    }

		    alloc_fts.Add(alloc);

		    rlt = out0;
		    return rlt;
		}

		/// <summary>
		/// Prepares operands for binary lowering: an operand whose link is a bundle (a non-empty
		/// links list, as made by a multi-result call or a comma) is reported and replaced in place
		/// by the bundle's first link. Null links are reported and left in the list.
		/// </summary>
		public void simplify(List<OpeLink> ope_links, int line_idx, string str)
		{
		    OpeLink oplink = null;
		    if(ope_links == null){
		        errors.Add(line_idx, String.Format("null link list for {0}", str));
		        return;
		    }
		    foreach(OpeLink oplink0 in ope_links){
		        oplink = oplink0;
		        if(oplink.link == null){
		            errors.Add(line_idx, "ope_link has no link");
		            continue;
		        }
		        if(oplink.link.links == null || oplink.link.links.Count == 0){ continue; }
		        errors.Add(line_idx, String.Format("{0} cannot process link list", str));
		        oplink.link = oplink.link.links[0];
		    }


		}
		/// <summary>
		/// Lowers a chain of '+' and '-'. Operands are split into names and everything else; each
		/// group of two or more is folded on its own, and the two results are then added, the
		/// non-name group first.
		/// </summary>
		public LinkFT alloc_add_sub(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    List<OpeLink> consts = null;
		    List<OpeLink> others = null;

		    OpeLink opelink = null;
		    List<OpeLink> ope_links1 = null;
		    int line_idx0 = 0;

		    simplify(ope_links, line_idx, "operator('+' or '-')");

		    consts = new List<OpeLink>();
		    others = new List<OpeLink>();

		    if(out0 == null){
		        line_idx0 = -1;
		    }
		    else{
		        line_idx0 = out0.line_idx;
		    }

		    foreach(OpeLink ope_link0 in ope_links){
		        opelink = ope_link0;

		        if(opelink.link == null){
		            errors.Add(line_idx, String.Format("link is null", new object[0] ));
		        }
		        else if(opelink.link.is_const){
		            consts.Add(opelink);
		        }
		        else if(opelink.link.is_name){
		            others.Add(opelink);
		        }
		        else if(opelink.link.is_abnormal){
		            consts.Add(opelink);
		        }
		        else{
		            consts.Add(opelink);
		        }
		    }

		    if(consts.Count == 0){
		        return alloc_add_sub_ex(out0, others, line_idx, func);
		    }
		    else if(others.Count == 0){
		        return alloc_add_sub_ex(out0, consts, line_idx, func);
		    }

		    // Trace a - 2 - b with inv set on the operators of 2 and b: consts [-2], others [a,
		    // -b]; others fold to _sub(a, b) into a temporary t marked '+', and the final pair
		    // gives _neg_add(2, t).
		    ope_links1 = new List<OpeLink>();

		    if(consts.Count > 1){
		        opelink = new OpeLink(new Ope("+"), alloc_add_sub_ex(null, consts, line_idx, func));
		        ope_links1.Add(opelink);
		    }
		    else{
		        ope_links1.Add(consts[0]);
		    }

		    if(others.Count > 1){
		        opelink = new OpeLink(new Ope("+"), alloc_add_sub_ex(null, others, line_idx, func));
		        ope_links1.Add(opelink);
		    }
		    else{
		        ope_links1.Add(others[0]);
		    }

		    return alloc_add_sub_ex(out0, ope_links1, line_idx, func);
		}

		/// <summary>
		/// Folds signed operands into _add, _sub, _neg_add or _neg_sub nodes, naming each from the
		/// inv flags of its left and right operator. It clears and refills the list it is given, so
		/// the caller's list ends up holding the last two operands.
		/// </summary>
		public LinkFT alloc_add_sub_ex(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    if(out0 == null){
		        out0 = tmp_link(ope_links[0].link.line_idx, func);
		    }
		    // With fewer than two operands the lone link, not out0, is returned, so no node writes
		    // out0.
		    if(ope_links.Count < 2){
		        errors.Add(line_idx, "operand < 2");
		        if(ope_links.Count > 0){
		            return ope_links[0].link;
		        }
		        else{
		            return null;
		        }
		    }

		    int i = 0;

		    LinkFT out1 = null;
		    AllocFT alloc0 = null;

		    List<OpeLink> ope_links0 = null;

		    bool flag0 = false;
		    bool flag1 = false;
		    bool flag2 = false;
		    bool flag3 = false;

		    OpeLink ope_link = null;

		    // Each round pairs neighbours (0,1), (2,3) and so on into temporaries marked '+',
		    // their signs absorbed by the node name, and carries an odd last operand over with its
		    // own operator. Five operands go 5, 3, 2 and then the final node below, four nodes in
		    // all.
		    while(ope_links.Count > 2){
		        ope_links0 = new List<OpeLink>();
		        for(i=0; i < ope_links.Count; i += 2){
		            if(i >= (ope_links.Count - 1)){
		                ope_links0.Add(ope_links[i]);
		                continue;
		            }
		            if(ope_links[i].ope == null){
		                flag0 = false;
		            }
		            else{
		                flag0 = ope_links[i].ope.inv;
		            }
		            if(ope_links[i+1].ope == null){
		                flag1 = false;
		            }
		            else{
		                flag1 = ope_links[i+1].ope.inv;
		            }
		            out1 = tmp_link(ope_links[i].link.line_idx, ope_links[i].link.func);
		            alloc0 = new AllocFT(out1, out1.line_idx);
		            if(flag0){
		                if(flag1){
		                    alloc0.name = "_neg_sub";
		                }
		                else{
		                    alloc0.name = "_neg_add";
		                }
		            }
		            else{
		                if(flag1){
		                    alloc0.name = "_sub";
		                }
		                else{
		                    alloc0.name = "_add";
		                }
		            }
		            alloc0.inlinks.Add(ope_links[i].link);
		            alloc0.inlinks.Add(ope_links[i+1].link);
		            alloc_fts.Add(alloc0);
		            ope_links0.Add(new OpeLink(new Ope("+"), out1));
		        }
		        ope_links.Clear();
		        foreach(OpeLink ope_link0 in ope_links0){
		            ope_link = ope_link0;
		            ope_links.Add(ope_link);
		        }
		    }

		    bool flag5 = false;
		    bool flag6 = false;

		    if(ope_links[0].ope == null){
		        flag2 = false;
		    }
		    else{
		        flag2 = ope_links[0].ope.inv;
		    }
		    flag5 = flag2;
		    if(ope_links.Count >= 2 && ope_links[1].ope != null){
		        flag3 = ope_links[1].ope.inv;
		    }
		    else{
		        flag3 = false;
		    }
		    flag6 = flag3;
		    AllocFT alloc = new AllocFT(out0, ope_links[0].link.line_idx);
		    // Left and right inv give _neg_sub, left only _neg_add, right only _sub, neither _add.
		    if(flag5){
		        if(flag6){
		            alloc.name = "_neg_sub";
		        }
		        else{
		            alloc.name = "_neg_add";
		        }
		    }
		    else if(flag6){
		        alloc.name = "_sub";
		    }
		    else{
		        alloc.name = "_add";
		    }

		    alloc.inlinks.Add(ope_links[0].link);
		    alloc.inlinks.Add(ope_links[1].link);

		    alloc_fts.Add(alloc);
		    return out0;
		}
		/// <summary>
		/// Splits factors by their operator's inv flag into numerators and denominators. Without
		/// denominators the product goes into out0; otherwise both sides are multiplied separately
		/// and divided, so with inv on each '/' operand, a * b / c / d becomes _div(a*b, c*d).
		/// </summary>
		public LinkFT alloc_mul_div(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    List<LinkFT> nums = null;
		    List<LinkFT> dens = null;
		    simplify(ope_links, line_idx, "operator('*' or '/')");

		    nums = new List<LinkFT>();
		    dens = new List<LinkFT>();
		    OpeLink opelink = null;
		    foreach(OpeLink ope_link0 in ope_links){
		        opelink = ope_link0;
		        if(opelink.ope != null && opelink.ope.inv){
		            dens.Add(opelink.link);
		        }
		        else{
		            nums.Add(opelink.link);
		        }
		    }
		    LinkFT den = null;
		    LinkFT num = null;

		    if(dens.Count == 0){
		        return alloc_mul(out0, nums, line_idx, func);
		    }
		    else{
		        den = alloc_mul(null, dens, line_idx, func);
		        num = alloc_mul(null, nums, line_idx, func);
		        return alloc_div(out0, num, den, line_idx, func);
		    }
		}

		/// <summary>
		/// Writes num / den into out0; a defaulted out0 takes the numerator's line and function.
		/// </summary>
		public LinkFT alloc_div(LinkFT out0, LinkFT num, LinkFT den, int line_idx, FuncTree func)
		{
		    AllocFT alloc = null;

		    if(out0 == null){
		        out0 = tmp_link(num.line_idx, num.func);
		    }
		    alloc = new AllocFT(out0, num.line_idx);
		    alloc.name = "_div";
		    alloc.inlinks.Add(num);
		    alloc.inlinks.Add(den);
		    alloc_fts.Add(alloc);

		    return out0;
		}

		/// <summary>
		/// Groups like alloc_add_sub but without signs: names in one group, all other links in the
		/// other, null links reported and dropped; each group is multiplied separately and the two
		/// products are then multiplied.
		/// </summary>
		public LinkFT alloc_mul(LinkFT out0, List<LinkFT> links, int line_idx, FuncTree func)
		{
		    List<LinkFT> consts = null;
		    List<LinkFT> names = null;

		    LinkFT linkft0 = null;

		    List<LinkFT> links1 = null;
		    consts = new List<LinkFT>();
		    names = new List<LinkFT>();

		    foreach(LinkFT linkft in links){
		        linkft0 = linkft;
		        if(linkft0 == null){
		            errors.Add(line_idx, "link is null");
		        }
		        else if(linkft0.is_const){
		            consts.Add(linkft0);
		        }
		        else if(linkft0.is_name){
		            names.Add(linkft0);
		        }
		        else if(linkft0.is_abnormal){
		            consts.Add(linkft0);
		        }
		        else{
		            consts.Add(linkft0);
		        }
		    }

		    if(consts.Count == 0){
		        return alloc_mul_ex(out0, names, line_idx, func);
		    }
		    else if(names.Count == 0){
		        return alloc_mul_ex(out0, consts, line_idx, func);
		    }

		    links1 = new List<LinkFT>();

		    if(consts.Count > 1){
		        links1.Add(alloc_mul_ex(null, consts, line_idx, func));
		    }
		    else{
		        links1.Add(consts[0]);
		    }
		    if(names.Count > 1){
		        links1.Add(alloc_mul_ex(null, names, line_idx, func));
		    }
		    else{
		        links1.Add(names[0]);
		    }

		    return alloc_mul_ex(out0, links1, line_idx, func);
		}

		public LinkFT alloc_error(Terms terms)
		{
		    errors.Add(terms.ln, String.Format("cannot allocate ({0})", terms));
		    return null;
		}

		/// <summary>
		/// With one link, it is returned as it is and no node is made. Larger lists are folded
		/// pairwise, as in alloc_add_sub_ex. All nodes, the final one included, honour
		/// use_logic_mul.
		/// </summary>
		public LinkFT alloc_mul_ex(LinkFT out0, List<LinkFT> links, int line_idx, FuncTree func)
		{
		    // An empty list, as from a division whose factors all carry inv, is reported and
		    // yields null.
		    if(links.Count < 1){
		        errors.Add(line_idx, "multiply operand < 2");
		        return null;
		    }
		    if(links.Count == 1){
		        return links[0];
		    }
		    int i = 0;

		    LinkFT out1 = null;
		    AllocFT alloc0 = null;

		    string opestr = null;

		    List<LinkFT> links0 = null;
		    LinkFT linkft = null;

		    // Pairwise rounds as in alloc_add_sub_ex, with no sign handling; links is cleared and
		    // refilled in place.
		    while(links.Count > 2){
		        links0 = new List<LinkFT>();
		        for(i=0; i < links.Count; i += 2){
		            if(i >= (links.Count - 1)){
		                links0.Add(links[i]);
		                continue;
		            }
		            out1 = tmp_link(links[i].line_idx, links[i].func);
		            alloc0 = new AllocFT(out1, links[i].line_idx);
		            if(eiviron.use_logic_mul){
		                opestr = "_mull";
		            }
		            else{
		                opestr = "_mul";
		            }
		            alloc0.name = opestr;
		            alloc0.inlinks.Add(links[i]);
		            alloc0.inlinks.Add(links[i+1]);
		            alloc_fts.Add(alloc0);
		            links0.Add(out1);
		        }
		        links.Clear();
		        foreach(LinkFT linkft0 in links0){
		            linkft = linkft0;
		            links.Add(linkft);
		        }
		    }

		    if(out0 == null){
		        out0 = tmp_link(links[0].line_idx, links[0].func);
		    }
		    AllocFT alloc = new AllocFT(out0, links[0].line_idx);
		    alloc.name = eiviron.use_logic_mul ? "_mull" : "_mul";
		    alloc.inlinks.Add(links[0]);
		    if(links.Count > 1){
		        alloc.inlinks.Add(links[1]);
		    }
		    alloc_fts.Add(alloc);

		    return out0;
		}
		/// <summary>
		/// Power groups are not lowered: the operator is reported and null returned.
		/// </summary>
		public LinkFT alloc_power(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    errors.Add(line_idx, "illegal operator");
		    return null;
		}
		/// <summary>
		/// Folds operands into binary nodes all named ope_str, pairing neighbours in rounds as
		/// alloc_add_sub_ex does; each temporary keeps its left operand's operator. Three operands
		/// a, b, c give t = ope_str(a, b), then ope_str(t, c) into out0.
		/// </summary>
		public LinkFT alloc_logic_ope(LinkFT out0, List<OpeLink> ope_links, string ope_str, int line_idx, FuncTree func)
		{
		    simplify(ope_links, line_idx, String.Format("function({0})", ope_str));

		    // Fewer than two operands is reported and yields null with no node.
		    if(ope_links.Count < 2){
		        errors.Add(line_idx, String.Format("terms({1}) for logic operation({0}) < 2", ope_str, ope_links.Count));
		        return null;
		    }

		    int i=0;

		    LinkFT out1 = null;
		    AllocFT alloc0 = null;

		    List<OpeLink> ope_links0 = null;
		    OpeLink opelink = null;

		    while(ope_links.Count > 2){
		        ope_links0 = new List<OpeLink>();
		        for(i=0; i < ope_links.Count; i+=2){
		            if(i >= (ope_links.Count - 1)){
		                ope_links0.Add(ope_links[i]);
		                continue;
		            }
		            out1 = tmp_link(ope_links[i].link.line_idx, ope_links[i].link.func);
		            alloc0 = new AllocFT(out1, ope_links[i].link.line_idx);
		            alloc0.name = ope_str;
		            alloc0.inlinks.Add(ope_links[i].link);
		            alloc0.inlinks.Add(ope_links[i+1].link);
		            alloc_fts.Add(alloc0);
		            ope_links0.Add(new OpeLink(ope_links[i].ope, out1));
		        }
		        ope_links.Clear();
		        foreach(OpeLink ope_link in ope_links0){
		            opelink = ope_link;
		            ope_links.Add(opelink);
		        }
		    }

		    if(out0 == null){
		        out0 = tmp_link(ope_links[0].link.line_idx, ope_links[0].link.func);
		    }

		    AllocFT alloc = new AllocFT(out0, ope_links[0].link.line_idx);
		    alloc.name = ope_str;
		    alloc.inlinks.Add(ope_links[0].link);
		    alloc.inlinks.Add(ope_links[1].link);

		    alloc_fts.Add(alloc);

		    return out0;
		}
		/// <summary>
		/// Lowers one comparison of exactly two operands; other counts are reported, and lowering
		/// then goes on with the first two.
		/// </summary>
		public LinkFT alloc_comp_ope(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    AllocFT alloc = null;

		    Ope ope = null;
		    string name = null;

		    simplify(ope_links, line_idx, "function(comp)");

		    if(ope_links.Count != 2){
		        string str = null;
		        if(ope_links.Count < 2){ str = "unknown"; }
		        else { str = ope_links[1].ope.str; }
		        errors.Add(line_idx, String.Format("terms({0}) for compair operator({1}) should be 2", ope_links.Count, str));
		    }

		    if(out0 == null){
		        out0 = tmp_link(ope_links[0].link.line_idx, ope_links[0].link.func);
		    }

		    ope = ope_links[1].ope;

		    // The second operand's operator picks the node: sel 0 is equality, 1 greater, -1 less,
		    // and inv takes the complement, so sel 1 with inv gives _le. Any other sel leaves name
		    // null.
		    switch(ope.sel){
		    case 0:
		        if(ope.inv){
		            name = "_ne";
		        }
		        else{
		            name = "_eq";
		        }
		        break;
		    case 1:
		        if(ope.inv){
		            name = "_le";
		        }
		        else{
		            name = "_gt";
		        }
		        break;
		    case -1:
		        if(ope.inv){
		            name = "_ge";
		        }
		        else{
		            name = "_lt";
		        }
		        break;
		    }

		    alloc = new AllocFT(out0, ope_links[0].link.line_idx);
		    alloc.inlinks.Add(ope_links[0].link);
		    alloc.inlinks.Add(ope_links[1].link);
		    alloc.name = name;

		    alloc_fts.Add(alloc);
		    return out0;
		}

		/// <summary>
		/// Lowers 'c ? a : b' as one _if node with inputs c, a and b in that order. The second
		/// operand must carry '?' and the third ':', or the call reports and returns null.
		/// </summary>
		public LinkFT alloc_if_eq(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    AllocFT alloc = null;

		    string ifstr = null;
		    string ifstr1 = null;
		    simplify(ope_links, line_idx, "function(if)");

		    if(out0 == null){
		        out0 = tmp_link(ope_links[0].link.line_idx, ope_links[0].link.func);
		    }

		    if(ope_links != null && ope_links.Count > 1){ ifstr1 = ope_links[1].ope.str; }
		    else { ifstr1 = "none"; }
		    if(ope_links != null && ope_links.Count > 2){ ifstr = ope_links[2].ope.str; }
		    else { ifstr = "none"; }
		    if(ifstr1 != "?" || ifstr != ":"){
		        errors.Add(line_idx, String.Format(
		            "illegal if operands. first({0}) should be '?' and second({1}) should be ':'",
		            ifstr1, ifstr));
		        return null;
		    }
		    alloc = new AllocFT(out0, ope_links[0].link.line_idx);
		    alloc.name = "_if";
		    alloc.inlinks.Add(ope_links[0].link);
		    alloc.inlinks.Add(ope_links[1].link);
		    alloc.inlinks.Add(ope_links[2].link);
		    
		    alloc_fts.Add(alloc);
		    return out0;
		}

		/// <summary>
		/// Connects values on the right of '=' to targets on the left, both flattened by unstruct,
		/// consuming left links in order. A right link with no alloc_ft gets a _let node into the
		/// next left link; otherwise each outlink of its alloc_ft takes the next left link, a
		/// temporary one through link.copy with no node, any other through a _let node. The left
		/// side is returned.
		/// </summary>
		public LinkFT alloc_let_ex(LinkFT left_links, LinkFT right_links, int line_idx)
		{
		    List<LinkFT> left = null;
		    List<LinkFT> right = null;

		    if(left_links != null){ left = left_links.unstruct(); }
		    if(right_links != null){ right = right_links.unstruct(); }

		    int cnt_left = 0;
		    int ri = 0;
		    for(ri = 0; right != null && left != null && ri < right.Count; ri++){
		        if(cnt_left >= left.Count){ break; }
		        if(right[ri].alloc_ft == null){
		            AllocFT a0 = new AllocFT(left[cnt_left], left[cnt_left].line_idx);
		            cnt_left++;
		            a0.name = "_let";
		            a0.inlinks.Add(right[ri]);
		            alloc_fts.Add(a0);
		            continue;
		        }
		        AllocFT alloc = right[ri].alloc_ft;

		        LinkFT linkft = null;

		        AllocFT a1 = null;
		        LinkFT left_link = null;
		        foreach(LinkFT link in alloc.outlinks){
		            linkft = link;
		            if(cnt_left >= left.Count){ break; }

		            if(link.is_tmp){
		                int cnt0 = cnt_left;
		                left_link = left[cnt0];
		                link.copy(left_link);
		                cnt_left++;
		                continue;
		            }
		            a1 = new AllocFT(left[cnt_left], left[cnt_left].line_idx);
		            cnt_left++;
		            a1.name = "_let";
		            a1.inlinks.Add(linkft);
		            alloc_fts.Add(a1);
		        }
		    }

		    // The count check comes first, so with a non-empty left side and no right side the
		    // mismatch is what gets reported.
		    if(left != null && cnt_left < left.Count){
		        errors.Add(left[cnt_left].line_idx, String.Format("link counts not match for '=' operator. left({0}), right({1})", left.Count, left.Count - cnt_left));
		    }
		    else if(left == null || right == null){
		        errors.Add(line_idx, "illegal form");
		    }

		    return left_links;
		}

		/// <summary>
		/// Lowers 'a = b = c' right to left: with more than two operands, everything after the
		/// first is lowered as its own assignment, whose returned left link (b here) becomes the
		/// right side for a.
		/// </summary>
		public LinkFT alloc_let(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    LinkFT left = null;

		    LinkFT right = null;

		    left = ope_links[0].link;
		    if(ope_links.Count == 2){
		        right = ope_links[1].link;
		    }
		    else{
		        List<OpeLink> ope_links1 = null;
		        ope_links1 = new List<OpeLink>();
		        for(int i = 1; i < ope_links.Count; i++){
		            ope_links1.Add(ope_links[i]);
		        }
		        right = alloc_let(out0, ope_links1, line_idx, func);
		    }
		    return alloc_let_ex(left, right, line_idx);
		}

		/// <summary>
		/// Makes out0, or a new temporary, a bundle whose links are the operand links in order; no
		/// node is added.
		/// </summary>
		public LinkFT alloc_comma(LinkFT out0, List<OpeLink> ope_links, int line_idx, FuncTree func)
		{
		    OpeLink ope_link = null;

		    if(ope_links.Count == 0){
		        return null;
		    }
		    if(out0 == null){
		        out0 = tmp_link(ope_links[0].link.line_idx, ope_links[0].link.func);
		    }
		    out0.links = new List<LinkFT>();
		    foreach(OpeLink ope_link0 in ope_links){
		        ope_link = ope_link0;
		        out0.links.Add(ope_link.link);
		    }
		    return out0;
		}

		public static void error(string message)
		{
		}

		/// <summary>
		/// Resolves a function name by scope: this node's children first, then each ancestor's
		/// children in turn, so an inner definition hides an outer one. The first match in list
		/// order wins, grandchildren are never searched, and null means not found.
		/// </summary>
		public FuncTree search(string name)
		{
		    FuncTree func = null;
		    foreach(FuncTree func0 in children){
		        func = func0;
		        if(func.name == name){ return func; }
		    }
		    if(parent != null){
		        return parent.search(name);
		    }
		    return null;
		}

		/// <summary>
		/// Regroups a token list so numbers split by the tokenizer come out as one string each,
		/// passing other tokens through; a '$' token stops the scan like the end of the list. State
		/// 0 is between items, 1 after an integer, 2 after a period, 3 after a mantissa ending in
		/// an exponent letter.
		/// </summary>
		public static List<string> gather_const(List<string> link_list)
		{
		    Regex reg_digit = new Regex("^[0-9]+$");
		    Regex reg_digit_real0 = new Regex("^[0-9]+[eEdDbB]$");
		    Regex reg_digit_real = new Regex("^[0-9]+[eEdDbB][0-9]+$");
		    Regex reg_digit_real_comp = new Regex("^[0-9]+[eEdDbB][0-9]+c$");
		    Regex reg_digit_comp = new Regex("^[0-9]+[cC]$");
		    Regex reg_real0 = new Regex("^[eEdDbB]$");
		    Regex reg_comp = new Regex("^[cC]$");
		    Regex reg_sign = new Regex("^[\\+\\-]$");
		    Regex reg_period = new Regex("^\\.$");

		    int idx = 0;

		    string str = null;
		    List<string> answer = null;

		    int state = 0;

		    // Trace ["1", ".", "5e", "-", "3"]: '1' leads to state 1, '.' to state 2, '5e' to
		    // state 3, '-' stays there, and '3' closes the constant "1.5e-3".
		    for(answer = new List<string>(), state = 0, str = ""; (idx < link_list.Count ? link_list[idx] : "$") != "$"; ){
		        switch(state){
		        case 0:
		            // A sign is held in str while the state stays 0, so ["-", "4"] gives "-4".
		            if(reg_sign.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		            }
		            else if(reg_period.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                state = 2;
		            }
		            else if(reg_digit.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                state = 1;
		            }
		            else if(reg_digit_real0.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                state = 3;
		            }
		            else if(reg_digit.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_comp.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_real.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_real_comp.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                answer.Add(str);
		                str = "";
		                state = 0;
		            }
		            else{
		                // Any other token is emitted alone, after any pending sign held in str.
		                if(str != ""){ answer.Add(str); }
		                str = (idx < link_list.Count ? link_list[idx++] : "$");
		                answer.Add(str);
		                str = "";
		            }
		            break;
		        case 1:
		            if(reg_period.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                state = 2;
		            }
		            else{
		                // A non-period ends the integer without consuming the token, which state 0
		                // handles on the next pass.
		                answer.Add(str);
		                str = "";
		                state = 0;
		            }
		            break;
		        case 2:
		            if(reg_digit.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_comp.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_real.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_real_comp.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                answer.Add(str);
		                str = "";
		                state = 0;
		            }
		            else if(reg_digit_real0.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                state = 3;
		            }
		            else{
		                answer.Add(str + "/*?*/");
		                str = "";
		                state = 0;
		            }
		            break;
		        case 3:
		            if(reg_sign.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		            }
		            else if(reg_digit.IsMatch(idx < link_list.Count ? link_list[idx] : "$") || reg_digit_comp.IsMatch(idx < link_list.Count ? link_list[idx] : "$")){
		                str = str + (idx < link_list.Count ? link_list[idx++] : "$");
		                answer.Add(str);
		                str = "";
		                state = 0;
		            }
		            else{
		                // A missing exponent value becomes 0, so "2e" followed by ")" gives "2e0".
		                str = str + "0";
		                answer.Add(str);
		                str = "";
		                state = 0;
		            }
		            break;
		        }
		    }
		    // Text still pending when the scan ends is emitted as it stands, e.g. a trailing "12"
		    // or "2e".
		    if(str != ""){
		        answer.Add(str);
		    }
		    return answer;
		}

		/// <summary>
		/// Collects the contents of one parenthesised group starting at tokens[index], dropping the
		/// parentheses and turning each comma into an empty-string entry; nested groups are
		/// flattened into the same list. The scan ends just past the parenthesis that closes the
		/// group, or at the end of tokens, and index is left there.
		/// </summary>
		public static List<string> set_links(string[] tokens, ref int index)
		{
		    int cnt = 0;

		    List<string> link_list = null;
		    link_list = new List<string>();

		    for(cnt=0; index < tokens.Length; index++){
		        if(tokens[index] == "("){
		            cnt++;
		        }
		        else if(tokens[index] == ")"){
		            cnt--;
		        }
		        else if(tokens[index] == ","){
		            link_list.Add("");
		        }
		        else {
		            link_list.Add(tokens[index]);
		        }
		        // Depth 0 means the group has closed, or that the first token was not '(', in
		        // which case only that token is taken. Example: ["(", "a", ",", "b", ")", "x"]
		        // from 0 gives ["a", "", "b"] and index 5.
		        if(cnt > 0){ continue; }
		        index++;
		        break;
		    }
		    return link_list;
		}
	}

} // end namespace BELVIFEN
