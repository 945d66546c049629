/*
 * Turns source text into a tree of Proc nodes holding parsed terms. parse splits the text into
 * lines, strips comments, joins continuation lines, and protects numeric literals with const2name.
 * It then splits each line into tokens on operator characters and treats the line as a '#'
 * directive, a proc header or an equation. An '#inport' directive goes to set_external_inlink,
 * which registers a Link and passes the remaining tokens to set_link_prop; that method uses
 * check_const to spot an inline flag constant. Equations are passed through estimate_const, and
 * optimize1 separately folds unary operators. The code shares state through the form's
 * compile_commons, compile_errors, list and eiviron, and through Uty.src_lines.
 */
namespace BELVIFEN
{
	using System;
	using System.Collections.Generic;
	using System.Text.RegularExpressions;
	using System.Windows.Forms;

	public partial class Form1 : System.Windows.Forms.Form
	{
		/// <summary>
		/// Reads link properties from tokens[idx] to the end of the array. A keyword such as man,
		/// exp or a *_delay form switches on one mode flag, and the next tokens are read as a
		/// parenthesised group, one token per phase. Example: 'man ( -3 , 7 , 1 )' checks '(' in
		/// phase 0, then sets minimum=-3, maximum=7 and bias=1, and checks ')' in phase 4 before
		/// returning to keyword scanning.
		/// </summary>
		public void set_link_prop(Link link, String[] tokens, Int32 idx,Int32 lno, Errors compile_errors)
		{
			String	 str=null;
			Int64		val;
			// At most one mode flag is true at a time, because keywords are only recognised in the
			// else branches below, which run when no flag is set. The single phase counter is
			// shared by all modes and reset to 0 on entry.
			bool  set_abnormal = false;
			bool  set_abnormal2 = false;
			bool  set_clock = false;
			bool  set_clock2 = false;
			bool  set_clock3 = false;
			bool  set_uf = false;
			bool  set_nan = false;
			int	phase = 0;
			bool	minus = false;

			// A link is certain unless an 'e' token appears.
			link.certain = true;
			while(idx < tokens.Length)
			{
				str = tokens[idx];
				// '+' and ',' are dropped everywhere, even inside a group, so '(1,2,3)' and '(1 2
				// 3)' give the same values.
				if(str == "+" || str == "," ) {idx++; continue;}
				// The sign applies to the next value token; every phase clears it after use, so a
				// '-' before '(' has no effect.
				if(str == "-" ) {minus = true; idx++; continue;}
				if(set_abnormal)
				{
					switch(phase)
					{
					case 0:
						// The token is consumed even if it is not '(', so parsing goes on and only
						// the error records the mismatch.
						if(str != "(") compile_errors.Add(lno, "parentheses not matched L");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						// The value is negated when a '-' came before it, e.g. '- 4' stores -4.
						link.man.minimum =  minus ? -val : val;
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.man.maximum =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						val = Uty.str2ll(str);
						link.man.bias =  minus ? -val : val;
						minus = false;
						phase = 4;
						break;
					case 4:
						// Phase 4 ends the group and gives control back to keyword matching on the
						// next token.
						if(str != ")") compile_errors.Add(lno, "parentheses not matched K");
						minus = false;
						phase = 0;
						set_abnormal = false;
						break;
					}
				}
				else if(set_abnormal2)
				{
					switch(phase)
					{
					case 0:
						if(str != "(") compile_errors.Add(lno, "parentheses not matched J");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						link.exp.minimum =  minus ? -val : val;
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.exp.maximum =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						val = Uty.str2ll(str);
						link.exp.bias =  minus ? -val : val;
						minus = false;
						phase = 4;
						break;
					case 4:
						if(str != ")") compile_errors.Add(lno, "parentheses not matched I");
						phase = 0;
						set_abnormal2 = false;
						break;
					}
				}
				else if(set_clock)
				{
					switch(phase)
					{
					case 0:
						if(str != "(") compile_errors.Add(lno, "parentheses not matched H");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						// clock_delay is narrowed to int with a cast, while logic_delay keeps the
						// 64-bit value.
						link.man.clock_delay =  (int)(minus ? -val : val);
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.man.logic_delay =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						if(str != ")") compile_errors.Add(lno, "parentheses not matched G");
						minus = false;
						phase = 0;
						set_clock = false;
						break;
					}
				}
				else if(set_clock2)
				{
					switch(phase)
					{
					case 0:
						if(str != "(") compile_errors.Add(lno, "parentheses not matched F");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						link.exp.clock_delay =  (int)(minus ? -val : val);
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.exp.logic_delay =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						if(str != ")") compile_errors.Add(lno, "parentheses not matched E");
						minus = false;
						phase = 0;
						set_clock2 = false;
						break;
					}
				}
				else if(set_clock3)
				{
					switch(phase)
					{
					case 0:
						if(str != "(") compile_errors.Add(lno, "parentheses not matched D");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						link.of.clock_delay =  (int)(minus ? -val : val);
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.of.logic_delay =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						if(str != ")") compile_errors.Add(lno, "parentheses not matched C");
						minus = false;
						phase = 0;
						set_clock3 = false;
						break;
					}
				}
				else if(set_uf)
				{
					switch(phase)
					{
					case 0:
						if(str != "(") compile_errors.Add(lno, "parentheses not matched B");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						link.uf.clock_delay =  (int)(minus ? -val : val);
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.uf.logic_delay =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						if(str != ")") compile_errors.Add(lno, "parentheses not matched A");
						minus = false;
						phase = 0;
						set_uf = false;
						break;
					}
				}
				else if(set_nan)
				{
					switch(phase)
					{
					case 0:
						if(str != "(") compile_errors.Add(lno, "parentheses not matched B");
						minus = false;
						phase = 1;
						break;
					case 1:
						val = Uty.str2ll(str);
						link.nan.clock_delay =  (int)(minus ? -val : val);
						minus = false;
						phase = 2;
						break;
					case 2:
						val = Uty.str2ll(str);
						link.nan.logic_delay =  minus ? -val : val;
						minus = false;
						phase = 3;
						break;
					case 3:
						if(str != ")") compile_errors.Add(lno, "parentheses not matched A");
						minus = false;
						phase = 0;
						set_nan = false;
						break;
					}
				}
				else if(str == "e")
				{
					link.certain = false;
				}
				else if(str == "of" && link.of == null)
				{
					// A nonzero result means '( 0' or '( 1' follows. The wire is then built with
					// fourth argument 0 and the constant (1 for '(1', 0 for '(0') as fifth;
					// otherwise the fourth argument is 1 and the fifth is 0.
					int flag_const = check_const(tokens, idx, lno, compile_errors);
					if(flag_const != 0)
					{
						link.of = new Wire(String.Format("{0}_of", link.name),
							true,
							0,
							0,
							(flag_const > 0) ? 1 : 0,
							link.man.module);
						// This skips '(' and the digit; the idx++ at the loop end then passes over
						// the next token, expected to be ')', without checking it.
						idx += 3;
					}
					else
					{
						link.of = new Wire(String.Format("{0}_of", link.name),
							true,
							0,
							1,
							0,
							link.man.module);
					}
					
				}
				else if(str == "uf" && link.uf == null)
				{
					int flag_const = check_const(tokens, idx, lno, compile_errors);
					if(flag_const != 0)
					{
						link.uf = new Wire(String.Format("{0}_uf", link.name),
							true,
							0,
							0,
							(flag_const > 0) ? 1 : 0,
							link.man.module);
						idx += 3;
					}
					else
					{
						link.uf = new Wire(String.Format("{0}_uf", link.name),
							true,
							0,
							1,
							0,
							link.man.module);
					}
				}
				else if(str == "nan")
				{
					int flag_const = check_const(tokens, idx, lno, compile_errors);
					if(flag_const != 0)
					{
						if(eiviron.nan_wire)
						{
							if(link.nan == null)
							{
								link.nan = new Wire(String.Format("{0}_nan", link.name),
									true,
									0,
									0,
									(flag_const > 0) ? 1 : 0,
									link.man.module);
							}
						}
						else
						{
							if(link.of == null)
							{
								link.of = new Wire(String.Format("{0}_of", link.name),
									true,
									0,
									0,
									(flag_const > 0) ? 1 : 0,
									link.man.module);
							}
							if(link.uf == null)
							{
								link.uf = new Wire(String.Format("{0}_uf", link.name),
									true,
									0,
									0,
									(flag_const > 0) ? 1 : 0,
									link.man.module);
							}
						}
						// Skips the constant the same way as for 'of'.
						idx += 3;
					}
					else
					{
						if(eiviron.nan_wire)
						{
							if(link.nan == null)
							{
								link.nan = new Wire(String.Format("{0}_nan", link.name),
									true,
									0,
									1,
									0,
									link.man.module);
							}
						}
						else
						{
							if(link.of == null)
							{
								link.of = new Wire(String.Format("{0}_of", link.name),
									true,
									0,
									1,
									0,
									link.man.module);
							}
							if(link.uf == null)
							{
								link.uf = new Wire(String.Format("{0}_uf", link.name),
									true,
									0,
									1,
									0,
									link.man.module);
							}
						}
					}
				}
				else if(str == "man")
				{
					set_abnormal = true;
					phase = 0;
				}
				else if(str == "man_delay")
				{
					set_clock = true;
					phase = 0;
				}
				else if(str == "exp")
				{
					// The exp wire is made with the two-argument Wire constructor, unlike the flag
					// wires above.
					if(link.exp == null)
						link.exp = new Wire(String.Format("{0}_exp", link.name),
							link.man.module);
					set_abnormal2 = true;
					phase = 0;
				}
				else if(str == "exp_delay")
				{
					if(link.exp == null)
						link.exp = new Wire(String.Format("{0}_exp", link.name),
							link.man.module);
					set_clock2 = true;
					phase = 0;
				}
				else if(str == "of_delay")
				{
					if(link.of == null)
						link.of = new Wire(String.Format("{0}_of", link.name),
							link.man.module);
					set_clock3 = true;
					phase = 0;
				}
				else if(str == "uf_delay")
				{
					if(link.uf == null)
						link.uf = new Wire(String.Format("{0}_uf", link.name),
							link.man.module);
					set_uf = true;
					phase = 0;
				}
				else if(str == "nan_delay")
				{
					if(link.nan == null)
						link.nan = new Wire(String.Format("{0}_nan", link.name),
							link.man.module);
					set_nan = true;
					phase = 0;
				}
				else
				{
					// An unknown token is reported and scanning continues with the next token.
					compile_errors.Add(lno, String.Format("error in external inlink: token({0}) illegal", str));
				}
				// Every token advances idx by exactly one, whatever mode or phase consumed it.
				idx++;
			}
		}

		/// <summary>
		/// Looks at the two tokens after the keyword at idx and leaves the caller's idx unchanged.
		/// It returns 1 for '( 1', -1 for '( 0' and 0 otherwise, so that 0 can mean 'no constant'
		/// and the caller's nonzero test can tell constant 0 apart. If no '(' follows, it returns 0
		/// without an error; if '(' is followed by nothing or by another token, it logs 'illegal
		/// flag constant'. Example: 'of ( 0 )' gives -1, and the caller builds the wire with
		/// constant 0.
		/// </summary>
		public int check_const(String[] tokens, Int32 idx, Int32 lno, Errors compile_errors)
		{
			idx++;
			if(idx < tokens.Length && tokens[idx] == "(")
			{
				idx++;
				if(idx >= tokens.Length)
				{
					compile_errors.Add(lno, "illegal flag constant");
					return 0;
				}
				else if(tokens[idx] == "0")
				{
					return -1;
				}
				else if(tokens[idx] == "1")
				{
					return 1;
				}
				compile_errors.Add(lno, "illegal flag constant");
				return 0;
			}

			return 0;
		}

		/// <summary>
		/// Handles '#inport name props...', with idx pointing at the name. The two checks here
		/// report to module.errors, while property errors from set_link_prop go to the form's
		/// compile_errors.
		/// </summary>
		public void set_external_inlink(string[] tokens, int idx, CompileCommons compile_commons, Module module, int ln)
		{
			Link link = null;
			if(compile_commons == null)
			{
				module.errors.Add(ln, String.Format("no entry specified for func({0})", compile_commons.fname));
				return;
			}
			else if(idx >= tokens.Length)
			{
				module.errors.Add(ln, String.Format("no inport name for func({0})", compile_commons.fname));
				return;
			}

			String name = tokens[idx];
			idx++;
			link = new Link(name, module);
			link.certain = true;
			// The link is added to inlinks before its properties are parsed, so it is registered
			// even if its property list has errors.
			compile_commons.inlinks.Add(link);
			set_link_prop(link, tokens, idx, ln, compile_errors);

		}


	    /// <summary>
	    /// Rewrites numeric literals so the later split on operator characters leaves them whole.
	    /// Inside a number, '.' becomes 'f', and a '-' or '+' right after an exponent letter (any
	    /// of eEdDbB) becomes 'm' or 'p'. Example: ' 1.5e-3' becomes ' 1f5em3', which parse later
	    /// decodes back. Each input character yields exactly one output character.
	    /// </summary>
	    public string const2name(string str)
		{
			string	 o;
		    int		state=0;
			string	 r;
			Regex	 i;
			Regex	 n;
			Regex	 d;
		    int		pos;

		    o = null;
		    i = null;
		    n = null;
		    d = null;
		    o = "";
		    // The delimiters: operators, '(', comma, '?', ':' and whitespace. A number is only
		    // recognised right after one of these.
		    i = new Regex("[\\(\\+\\-\\/\\*\\,\\&\\|\\^\\!\\=\\<\\>\\?\\:\\s]") ;
		    n = new Regex("[0-9]") ;
		    d = new Regex("[eEdDbB]");
		    pos = 0;
		    for(; pos < str.Length; pos++ )
		    {
		        r = str[pos] + "";
		        // State 0 is plain text, 1 follows a delimiter, 2 is integer digits, 3 is fraction
		        // digits, 4 follows an exponent letter and 5 is exponent digits.
		        switch(state)
				{
				case 0:
		            if(i.IsMatch(r.ToString())) state = 1;
		            break;
				case 1:
		            // A digit only starts a number in state 1, so in a name such as a1.b the digit
		            // is not treated as a number and the '.' stays a separator. A number at the
		            // very start of the string is also left unchanged.
		            if(n.IsMatch(r.ToString())) state = 2;
		            else if(!i.IsMatch(r.ToString())) state = 0;
		            break;
				case 2:
		            // The decimal point is replaced by 'f' so the '.' separator in sep does not
		            // split the literal.
		            if(r.ToString() == ".")
		            {
		                r = "f" + "";
		                state = 3;
		            }
		            else if(d.IsMatch(r.ToString())) state = 4;
		            else if(!n.IsMatch(r.ToString()))
		            {
		                if(i.IsMatch(r.ToString())) state = 1;
		                else state = 0;
		            }
		            break;
				case 3:
		            if(d.IsMatch(r.ToString())) state = 4;
		            else if(!n.IsMatch(r.ToString()))
		            {
		                if(i.IsMatch(r.ToString())) state = 1;
		                else state = 0;
		            }
		            break;
				case 4:
		            // This is a separate if, not an else-if, so after '-' becomes 'm' the chain
		            // below still runs, testing 'm' against the '+', digit and delimiter cases.
		            if(r.ToString() == "-")
		            {
		                r = "m" + "";
		                state = 5;
		            }
		            if(r.ToString() == "+")
		            {
		                r = "p" + "";
		                state = 5;
		            }
		            else if(n.IsMatch(r.ToString()))
		            {
		                state = 5;
		            }
		            else if(i.IsMatch(r.ToString()))
		            {
		                state = 1;
		            }
		            else state = 0;
		            break;
				case 5:
		            if(!n.IsMatch(r.ToString()))
		            {
		                if(i.IsMatch(r.ToString())) state = 1;
		                else state = 0;
		            }
		            break;
		        }
		        o += r;
		    }
		    return o;
		}
		
		/// <summary>
		/// Builds the Proc tree under root from mhdl_text, one logical line at a time. Indentation
		/// places each proc header in the tree, and equations attach to the proc that is current
		/// when they appear.
		/// </summary>
		public void parse(Proc root)
		{
		    Proc t = null;
		    int  at;
		    int  plv = -1;
		    IntStr token;
		    int  i;
		    int  j;
		    int  k;
		    Line  l=null;
		    bool rem;
		    String str=null;
		    String str2=null;
		    String[,] expr = null;
		    Proc  proc  =null;
		    String msg   =null;
		    List<Line>	 lines;
		    Var			 var;
		    List<String> before=null;
		    int 	phase;
		    bool	param_mode;
		    String		rem_str = null;
		    Regex	bs;
		    String	bs_sub;
		    Regex	e;
		    Regex	sp;
		    Regex	fr;
		    Regex	remli;
		    Regex	sep;
		    Term	term;

		    t = root;
		    // compile_commons is cleared on every parse, so entries, inlinks and the nonstop flag
		    // from an earlier run do not carry over.
		    compile_commons.clear();
			compile_commons.eiviron = eiviron;
		    before = new List<string>();
		    rem = false;
		    phase = 0;
		    msg = "";
		    // A line ending in an operator, '(', comma, '.', '?' or ':' (plus trailing spaces)
		    // continues on the next line. Its text stays in rem_str and the next line is appended
		    // to it.
		    remli = new Regex("[\\(\\+\\-\\*\\/\\^\\&\\|\\!\\,\\.\\?\\:\\=\\>\\<][\\ ]*$");
		    // Each operator or punctuation character is wrapped in backticks so it becomes its own
		    // token. Whitespace also becomes a backtick, runs are collapsed, and the ends are
		    // trimmed, so 'a = b+1' becomes 'a`=`b`+`1'.
		    sep = new Regex("([\\+\\-\\*\\/\\&\\|\\^\\<\\>\\=\\~\\!\\(\\)\\,\\.\\?\\:\\#])");
		    bs_sub = "`$1`";
		    bs = new Regex("^`");
		    e = new Regex("`$");
		    sp = new Regex("[\\ \\t\\r\\n]+");
		    // Matches the literal forms produced by const2name, so they can be decoded after the
		    // split.
		    fr  = new Regex("^[0-9]+(f[0-9]*)?([eEdDbB][pm]?[0-9]+)?[eE]?$");
		    lines = new List<Line>();
		    // "\r\n", "\n" and a literal '$' end a source line, because all become '$' before the
		    // split.
		    str2 = mhdl_text.Replace("\r\n", "$").Replace('\n', '$');
		    // The index into Uty.src_lines is the line number ln that is passed to Line, Proc and
		    // error reports.
		    Uty.src_lines = str2.Split('$');

			param_mode = false;

		    for(at=0; at<Uty.src_lines.Length; at++)
		    {
		        int		ln;
		        int	prv = -1;

		        ln = at;
		        str = Uty.src_lines[at];

				// rem_str is kept after a continuation line, which is how the following line gets
				// joined to it.
				if(!param_mode) rem_str = "";

		        while(true)
		        {
		            if(rem)
		            {
		                prv = str.IndexOf("*/");
		                if(prv >= 0)
		                {
		                    str = str.Substring(prv+2, str.Length-prv-2);
		                    rem = false;
		                    continue;
		                }
		                break;
		            }
		            prv = str.IndexOf("/*");
		            plv = str.IndexOf("//");
		            if(prv < 0 || (plv >= 0 && prv >= plv)) break;
		            rem_str += str.Substring(0, prv);
		            str = str.Substring(prv+2, str.Length-prv-2);
		            rem = true;
		        }
		        if(!rem)
		        {
		            if(plv >= 0 && (prv < 0 || plv < prv))
		                rem_str += str.Substring(0, plv);
		            else
		                rem_str += str;
		        }

				if(rem_str.Length == 0) continue;

				// The joined text waits for the next line instead of being tokenised now.
				if(remli.IsMatch(rem_str))
				{
					param_mode = true;
					continue;
				}
				else param_mode = false;
				
		        l = new Line(t, ln);
		        // The level is the number of leading spaces (tabs do not count), and it decides
		        // proc nesting below.
		        for(l.level = 0; l.level<rem_str.Length && rem_str[l.level] == ' '; l.level++);
		        // Must run before sep, or the '.', '+' and '-' inside literals would be split into
		        // separate tokens.
		        rem_str = const2name(rem_str);
		        rem_str = sep.Replace(rem_str, bs_sub);
		        rem_str = sp.Replace(rem_str, "`");
		        for(; rem_str.Contains("``"); ) rem_str = rem_str.Replace("``","`");
		        rem_str = bs.Replace(rem_str, "");
		        rem_str = e.Replace(rem_str, "");

		        // Two-character operators come out of the split as separate tokens; these rows
		        // merge them back. Example: 'a==b' becomes 'a`=``=`b', collapses to 'a`=`=`b', and
		        // is rewritten to 'a`==`b'. '><' and '<>' both become '!=', '!<' and '=>' become
		        // '>=', and '!>' and '=<' become '<='.
		        expr = new string[,] {
		            {"`=`=`","`==`"},
		            {"`!`=`","`!=`"},
		            {"`>`<`","`!=`"},
		            {"`<`>`","`!=`"},
		            {"`!`<`","`>=`"},
		            {"`>`=`","`>=`"},
		            {"`=`>`","`>=`"},
		            {"`!`>`","`<=`"},
		            {"`<`=`","`<=`"},
		            {"`=`<`","`<=`"},
		            {"`~`&`","`~&`"},
		            {"`~`|`","`~|`"},
		            {"`~`^`","`~^`"}
		        };

		        // Length counts every element of the 2D array, so halving it gives the 13 rows.
		        for(i=0; i<expr.Length/2; i++)
				{
		            rem_str = rem_str.Replace(expr[i,0],expr[i,1]);
				}

		        if(rem_str.Length == 0) continue;
		        l.tokens = rem_str.Split('`');
		        for(j=0; j<l.tokens.Length; j++)
		        {
		            // Decodes protected literals, e.g. '1f5em3' back to '1.5e-3'.
		            if(fr.IsMatch(l.tokens[j]))
		            {
		                l.tokens[j] = l.tokens[j].Replace("m", "-");
		                l.tokens[j] = l.tokens[j].Replace("p", "+");
		                l.tokens[j] = l.tokens[j].Replace("f", ".");
		            }
		        }

		        // The bracket count is only reported; the line is still added and processed.
		        j = 0;
		        i = 0;
		        foreach(String tms in l.tokens)
		        {
		            if(tms == "(") i++;
		            if(tms == ")") j++;
		        }
		        if(i != j)
		        {
		            compile_errors.Add(ln, "parentheses not matched");
		            msg = "tokens: ";
		            foreach(String tmp in l.tokens)
		                msg += tmp + " ";
		            compile_errors.Add(ln, msg);
		            list.Add(msg);
		        }

		        if(l.tokens.Length == 0) continue;
		        lines.Add(l);

		        // A line with a '=' token is an equation (phase 1); any other line is a proc
		        // header.
		        phase = 0;
		        for(k=0; k<l.tokens.Length; k++)
		        {
		            if(l.tokens[k] == "=")
		            {
		                phase = 1;
		                break;
		            }
		        }

		        // Directives: '#entry name' sets the entry, '#inport ...' registers an external
		        // inlink on dummy_module, and '#nonstop' sets the nonstop flag.
		        if(l.tokens[0] == "#")
		        {
		            if(l.tokens[1] == "entry")
		                compile_commons.entry = l.tokens[2];
		            else if(l.tokens[1] == "inport")
		            {
		                set_external_inlink(l.tokens, 2, compile_commons, dummy_module, ln);
		            }
		            else if(l.tokens[1] == "nonstop")
		            {
						if(compile_commons != null)
		                    compile_commons.nonstop = true;
		            }
		            else
		            {
		                list.Add(String.Format("*** error(parse): derective(#{0}) illegal", l.tokens[1]));
		                compile_errors.Add(ln, String.Format("illegal derective(#{0})", l.tokens[1]));
		                continue;
		            }
		        }
		        else if(phase == 0)
		        {
		            proc = new Proc(eiviron, compile_errors, list, ln);
		            proc.name = l.next_token().str;
		            proc.level = l.level;
		            proc.ln = ln;
		            // Walks up from the current proc to the nearest ancestor that is less indented
		            // than this line, stopping at the node with no parent. Example: f at level 0,
		            // then g at level 2, makes g a child of f; a following h at level 0 walks g to
		            // f to root and becomes a child of root.
		            for(; t.parent != null && t.level >= l.level; t = t.parent);
		            proc.parent = t;
		            token = l.top_token();
		            if(token.str == ".")
		            {
		                l.next_token();
		                token = l.top_token();
		                if(token.str == "(")
		                {
		                    l.next_token();
		                    do
		                    {
		                        token = l.next_token();
		                        // A '$' token is taken to mean the line ran out before ')'.
		                        if(token.str == "$") {
		                            compile_errors.Add(token.level, "outport list broken");
		                            break;
		                        }
		                        if(token.str == ")") break;
		                        if(token.str == ",") continue;
		                        var = new Var(token.str);
		                        if(var.is_abnormal)
		                        {
		                            compile_errors.Add(token.level, String.Format("abnormal token({0})", token.str));
		                        }
		                        proc.outports.Add(var);
		                    }
		                    while(true);

		                }
		                else
		                {
		                    var = new Var(l.next_token());
		                    if(var.is_abnormal)
		                    {
		                        list.Add(String.Format("*** error(parse): abnormal outport name({0})", var.name));
		                        compile_errors.Add(ln, String.Format("abnormal outport name({0})", var.name));
		                    }
		                    proc.outports.Add(var);
		                }
		            }
		            else
		            {
		                var = new Var(proc.name);
		                if(var.is_abnormal)
		                {
		                    list.Add(String.Format("*** error(parse): func name({0}) cannot be out var name", var.name));
		                    compile_errors.Add(ln, String.Format("illegal func name({0})", var.name));
		                }
		                proc.outports.Add(var);
		            }

		            if(l.next_token().str == "(")
		            {
		                do
		                {
		                    token = l.next_token();
		                    if(token.str == "$")
		                    {
		                        compile_errors.Add(token.level, "inport list broken");
		                        break;
		                    }
		                    if(token.str == ")") break;
		                    if(token.str == ",") continue;
		                    var = new Var(token);
		                    if(var.is_abnormal)
		                    {
		                        compile_errors.Add(token.level, String.Format("abnormal inport name({0})", token));
		                    }
		                    proc.inports.Add(var);
		                }
		                while(true);
		            }
		            // The new proc becomes current, so following equations and more deeply
		            // indented headers attach to it.
		            t.children.Add(proc);
		            proc.parent = t;
		            t = proc;
		        }
		        else
		        {
		            // Equations attach to the current proc t without any indentation walk.
		            // estimate_const runs before the term is stored, so constant marking follows
		            // source order.
		            term = new Term(l.proc_terms(list, compile_errors, t, ln), null, ln);
		            estimate_const(term);
		            t.root_terms.terms.Add(term);
		        }
		    }

		}

		/// <summary>
		/// Reports whether a term is constant. A var counts if it is_const or est_const. A unary
		/// term takes its answer from its operand. A term list is constant when every member is,
		/// and an empty list counts as constant. A term with none of these is not constant.
		/// </summary>
		public bool estimate_const(Term term)
		{
		    bool b;
		    int i;
		    if(term.var != null)
		    {
		        if(term.var.is_const || term.var.est_const)
		        {
		            return true;
		        }
		    }
		    if(term.ope_term != null)
		    {
		        b = estimate_const(term.ope_term.term);
		    }
		    else if(term.terms != null)
		    {
		        if(term.terms.level != 3)
		        {
		            bool rv = true;
		            // Every member is evaluated even after one returns false, so marking inside
		            // later members still happens.
		            foreach(Term t in term.terms.terms)
		            {
		                if(!estimate_const(t))
		                    rv = false;
		            }
		            b = rv;
		        }
		        else
		        {
		            if(estimate_const(term.terms.terms[term.terms.terms.Count-1]))
		            {
		                for(i=0; i<term.terms.terms.Count-1; i++)
		                {
		                    if(term.terms.terms[i].var == null) continue;
		                    term.terms.terms[i].var.est_const = true;
		                }

		                b = true;
		            }
		            else
		            {
		                b = false;
		            }
		        }
		    }
		    else
		    {
		        b = false;
		    }

		    return b;
		}


		/// <summary>
		/// Simplifies unary operators. For a term list, each child is optimised and the list is
		/// refilled in place, and the term's own operator is left alone. A unary operator on a
		/// constant is folded into a new constant var. Two stacked unaries are reduced to one
		/// through unary_tbl, or removed when both are '-'.
		/// </summary>
		public Term optimize1(Term term)
		{
		    Ope o;
		    Var v;
		    int i;
		    Ope o2;
		    o = null;
		    v = null;
		    o2 = null;
		    if(term == null) return null;

		    if(term.terms != null && term.terms.terms != null)
		    {
		        List<Term> rv = new List<Term>();
		        foreach(Term tm in term.terms.terms)
		        {
		            rv.Add(optimize1(tm));
		        }
		        term.terms.terms.Clear();
		        foreach(Term tm in rv)
		        {
		            term.terms.terms.Add(tm);
		        }
		        return term;
		    }
		    if(term.ope_term != null)
		    {
		        if(term.ope_term.term != null)
		        {
		            // Only recurses when the operand itself carries an operator; a plain operand
		            // has nothing to fold.
		            if(term.ope_term.term.ope_term != null)
		            {
		                term.ope_term.term = optimize1(term.ope_term.term);
		            }
		        }
		    }
		    if(term.ope_term == null || term.ope_term.term == null)
		    {
		        return term;
		    }
		    if(term.ope_term.term.var != null)
		    {
		        if(term.ope_term.term.var.is_const)
		        {
		            o = term.ope_term.ope;
		            v = term.ope_term.term.var;
		            if(o != null && o.str == "-")
		            {
		                // Negation toggles a leading '-' in the constant's name: '5' becomes '-5'
		                // and '-5' becomes '5'.
		                if(v.name[0] != '-')
		                {
		                    term.var = new Var("-" + v.name);
		                }
		                else
		                {
		                    term.var = new Var(v.name.Substring(1, v.name.Length-1));
		                    if(term.var.is_abnormal)
		                    {
		                        list.Add(String.Format("*** error(optimize1): name({0}) cannot be constant", term.var.name));
		                        compile_errors.Add(term.ln, String.Format("illegal constant({0})", term.var.name));
		                    }
		                }
		                term.ope_term = null;
		            }
		            else if(o.str == "!")
		            {
		                // '!' gives 1 for a zero constant and 0 otherwise; '!!' gives the reverse.
		                // '-!' and '-!!' do the same with -1 in place of 1.
		                if(!v.is_zero)
		                {
		                    term.var = new Var("0");
		                }
		                else
		                {
		                    term.var = new Var("1");
		                }
		                term.ope_term = null;
		            } 
		            else if(o.str == "!!")
		            {
		                if(!v.is_zero)
		                {
		                    term.var = new Var("1");
		                }
		                else
		                {
		                    term.var = new Var("0");
		                }
		                term.ope_term = null;
		            }
		            else if(o.str == "-!")
		            {
		                if(!v.is_zero)
		                {
		                    term.var = new Var("0");
		                }
		                else
		                {
		                    term.var = new Var("-1");
		                }
		                term.ope_term = null;
		            } 
		            else if(o.str == "-!!")
		            {
		                if(!v.is_zero)
		                {
		                    term.var = new Var("-1");
		                }
		                else
		                {
		                    term.var = new Var("0");
		                }
		                term.ope_term = null;
		            }
		            else
		            {
		                // An unknown operator logs an error; the constant is set as var, but
		                // ope_term is not cleared.
		                term.var = v;
		                compile_errors.Add(term.ln, String.Format("illegal unary({0})", o.str));
		            }
		            return term;
		        }
		    }
		    if(term.ope_term.term.ope_term == null)
		    {
		        return term;
		    }
		    // With three or more stacked unaries, the inner pair is reduced first and then the
		    // outer term is retried, so folding works from the innermost level outward.
		    if(term.ope_term.term.ope_term.term != null)
		    {
		        if(term.ope_term.term.ope_term.term.ope_term != null)
		        {
		            term.ope_term.term = optimize1(term.ope_term.term);
		            return optimize1(term);
		        }
		    }

		    o = term.ope_term.ope;
		    o2 = term.ope_term.term.ope_term.ope;
		    // '- -x' returns the innermost operand term itself, dropping both operator levels.
		    if(o.str == "-" && o2.str == "-")
		    {
		        return term.ope_term.term.ope_term.term;
		    }

		    // Each unary_tbl row gives an outer operator, an inner operator and the single
		    // operator that replaces the pair. The first matching row wins and removes the inner
		    // level; pairs not in the table are left as they are.
		    for(i=0; i<unary_tbl_length; i++)
		    {
		        if(o.str == unary_tbl[i,0] && o2.str == unary_tbl[i,1])
		        {
		            term.ope_term.ope = new Ope(unary_tbl[i,2]);
		            term.ope_term.term = term.ope_term.term.ope_term.term;
		            break;
		        }
		    }

		    return term;
		}
	}
}
