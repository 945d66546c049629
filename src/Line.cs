/*
 * Parses one tokenised source line into an expression tree by recursive descent. Line keeps up to
 * five tokens and a cursor; next_token reads and advances, top_token only peeks, and both return
 * "$" with number -1 past the end. get_term reads one operand: a parenthesised expression, a unary
 * operator with its operand, a function call or a variable. proc_terms groups operands by operator
 * level, nesting runs of higher-level operators inside the current group. Every get_term and
 * proc_terms call pushes list on entry and pops it on each exit.
 */
using System.Windows.Forms;

namespace BELVIFEN
{
	public class Line
	{
		public int      level;
		public Proc     proc;
		public string[] tokens;
		/// <summary>
		/// Index of the next token to read; it only moves within 0 to tokens.Length.
		/// </summary>
		public int      cur;
		public int      ln;

		public Line(int level, Proc proc, int ln)
		{
			this.level = level;
			this.proc  = proc;
			this.ln    = ln;
			tokens     = new string[5];
		}

		public Line(Proc proc, int ln)
		{
			tokens    = new string[5];
			this.proc = proc;
			this.ln   = ln;
		}

		/// <summary>
		/// Steps the cursor back one and overwrites that slot with token. At position 0 it does
		/// nothing, so a token can only replace one already read.
		/// </summary>
		public void push(string token)
		{
			if (cur == 0) {
			}
			else {
				cur -= 1;
				tokens[cur] = token;
			}
		}

		public void push()
		{
			if (cur == 0) {
			}
			else {
				cur -= 1;
			}
		}

		public IntStr next_token()
		{
			IntStr istr;
			if (cur < tokens.Length) {
				string s = tokens[cur];
				cur += 1;
				istr = new IntStr(ln, s);
			}
			else {
				istr = new IntStr(-1, "$");
			}
			return istr;
		}

		public IntStr top_token()
		{
			if (cur < tokens.Length) {
				return new IntStr(ln, tokens[cur]);
			}
			return new IntStr(-1, "$");
		}

		public void back_token()
		{
			if (cur > 0) {
				cur -= 1;
			}
		}

		public void init_token()
		{
			cur = 0;
		}

		/// <summary>
		/// Reads tokens until one has an operator level within Form1's min and max levels. An
		/// illegal-operator error is recorded for each token skipped.
		/// </summary>
		public Ope get_ope(Errors errors)
		{
			for (Ope ope = null; ; ) {
				ope = new Ope(next_token(), proc);
				if (ope.level >= Form1.min_ope_level && ope.level <= Form1.max_ope_level) {
					return ope;
				} else {
					errors.Add(ln, string.Format("illegal operator({0})", ope.str));
				}
			}
		}

		public Term get_term(IndentedList list, Errors errors, Proc proc, int ln)
		{
			IntStr  first     = null;
			Term    rparen    = null;
			IntStr  lparen    = null;
			Ope     ope       = null;
			Terms   terms     = null;
			Term    term      = null;
			int     tok       = 0;
			FuncAlloc funcAll = null;
			Term    func      = null;
			Var     var       = null;
			Term    var_term  = null;

			list.Push();
			// The first token is peeked, not consumed; each branch consumes it itself.
			first = top_token();
			if (first == null) {
				errors.Add(ln, "cannot get term");
				list.Pop();
				return null;
			} else if (first.str == "$") {
				errors.Add(ln, "no tokens");
				list.Add("no tokens error");
				list.Pop();
				return null;
			} else {
				tok = Uty.classify_token(first.str);
				// After "(", the first term and operator are read, then proc_terms folds further
				// operators into one Terms until ")" closes it. Reaching "$" before ")" is an
				// error.
				if (first.str == "(") {
					lparen = next_token();
					term   = get_term(list, errors, proc, ln);
					ope    = get_ope(errors);
					do {
						if (ope.str == "$") {
							errors.Add(ln, "illegal form");
							list.Pop();
							return null;
						} else if (ope.str == ")") {
							list.Pop();
							return term;
						}
						terms = proc_terms(term, ope, list, errors, proc, ln);
						if (terms == null) {
							errors.Add(ln, "illegal form");
							list.Pop();
							return null;
						}
						ope = terms.dangling;
						term = new Term(terms, null, ln);
					} 
					while (true);
				} else if (tok == 0) {
					if (!Uty.is_unary(first.str)) {
						errors.Add(first.level, string.Format("illegal unary operator({0})", first.str));
						list.Pop();
						return null;
					}
					rparen = new Term(new OpeTerm(new Ope(next_token()), get_term(list, errors, proc, ln)), null, ln);
					list.Pop();
					return rparen;
				}
				else {
					// The name is consumed, and the token after it decides: "(" makes a function
					// call whose arguments proc_terms parses, anything else a variable looked up
					// in proc. A wrong token class is recorded as an error, but the term is still
					// built.
					lparen  = next_token();
					first   = top_token();
					if (first.str == "(") {			//function
						if (tok != 1) {
							errors.Add(ln, string.Format("function name({0}) not proper", lparen.str));
						}
						next_token();

						funcAll = new FuncAlloc(lparen.str, proc, ln);
						funcAll.terms = proc_terms(list, errors, proc, ln);
						func = new Term(funcAll, null, ln);
						list.Pop();
						return func;
					} else {							//variables
						var = proc.get_var(lparen);
						if (tok == 3) {
							errors.Add(ln, string.Format("illegal link({0})", lparen.str));
						}
						var_term = new Term(var, null, ln);
						list.Pop();
						return var_term;
					}
				}
			}
		}

		/// <summary>
		/// Builds one Terms group for the level of ope, which follows term. Each later term is
		/// appended with the operator before it in term.ope. When the operator after a term has a
		/// higher level, that term starts a nested group whose dangling operator is read back. A
		/// lower-level operator ends the group and stays in dangling for the caller. Example, if *
		/// has a higher level than + and -: in a + b * c - d, b * c becomes a nested group and the
		/// outer group goes on with - d.
		/// </summary>
		public Terms proc_terms(Term term, Ope ope, IndentedList list, Errors errors, Proc proc, int ln)
		{
			Terms terms    = null;
			Terms terms_in = null;

			list.Push();

			terms = new Terms(term, ope, proc, ln);
			// An end token or ")" right after the first term closes the group, keeping that token
			// as dangling so the caller can tell how it ended.
			if (ope.str == "$" || ope.str == ")") {
				terms.dangling = ope;
				list.Pop();
				return terms;
			}

			term = get_term(list, errors, proc, ln);
			ope  = get_ope(errors);
			for (; ;) {
				// A null term abandons the group, and null is returned after the error.
				if (term == null) {
					errors.Add(ln, "illegal form");
					break;
				}
				if (ope.level > terms.level) {
					terms_in = proc_terms(term, ope, list, errors, proc, ln);
					if (terms_in == null) {
						errors.Add(term.ln, "illegal form");
						break;
					}
					ope = terms_in.dangling;
					term = new Term(terms_in, null, ln);
				} else {
					term.ope = terms.dangling;

					terms.terms.Add(term);

					terms.dangling = ope;
					if (ope.level >= terms.level) {
						term = get_term(list, errors, proc, ln);
						ope = get_ope(errors);
					} else {
						list.Pop();
						return terms;
					}
				}
			}
			list.Pop();
			return null;
		}

		public Terms proc_terms(Term term, Ope ope, IndentedList list, Errors errors, int ln)
		{
			return proc_terms(term, ope, list, errors, null, ln);
		}

		/// <summary>
		/// Parses a whole expression from the current token, as used for function arguments.
		/// </summary>
		public Terms proc_terms(IndentedList list, Errors errors, Proc proc, int ln)
		{
			Term term = get_term(list, errors, proc, ln);
			Ope  ope  = get_ope(errors);
			return proc_terms(term, ope, list, errors, proc, ln);
		}
	}
}
