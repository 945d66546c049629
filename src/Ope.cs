/*
 * Builds the operator and expression-tree types used while parsing. Ope describes an operator by
 * its text, precedence level, inversion flag and selector, filled in from the shared Form1.ope_tbl
 * either by the numeric triple or by the text. Terms holds operands joined by operators of one
 * level, and Terms.Add takes operands one at a time together with the operator that follows each.
 * It opens a child group for a higher level and closes back into the parent for a lower one, so
 * precedence shapes the tree as tokens arrive. Term is a single operand, and ToString and disp
 * render the tree as text.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;

namespace BELVIFEN {
	public class Ope {
		public string str;
		public int level;
		public bool inv;
		public int sel;
		public Proc proc;

		/// <summary>
		/// Builds an operator from its numeric triple.
		/// </summary>
		public Ope(int level, bool inv, int sel) {
			this.level = level;
			this.inv = inv;
			this.sel = sel;
			str = "???";

			// The scan never stops early, so when several table entries share the triple the last
			// one's text wins; with no match str stays "???".
			for (int i = 0; i < Form1.ope_tbl.Length; i++) {
				if (Form1.ope_tbl[i].level == level && Form1.ope_tbl[i].inv == inv && Form1.ope_tbl[i].sel == sel) {
					str = Form1.ope_tbl[i].str;
				}
			}
		}

		public Ope(string str, int level, bool inv, int sel) {
			this.str = str;
			this.level = level;
			this.inv = inv;
			this.sel = sel;
		}

		public Ope(string str, int level, bool inv, int sel, Proc proc) {
			this.str = str;
			this.level = level;
			this.inv = inv;
			this.sel = sel;
			this.proc = proc;
		}

		/// <summary>
		/// Text lookup stops at the first matching entry. With no match it asserts in debug builds,
		/// then falls back to level 13 with inv and sel left at their defaults.
		/// </summary>
		public Ope(IntStr int_str) {
			str = int_str.str;
			proc = null;
			for (int i = 0; i < Form1.ope_tbl.Length; i++) {
				if (Form1.ope_tbl[i].str == str) {
					level = Form1.ope_tbl[i].level;
					inv = Form1.ope_tbl[i].inv;
					sel = Form1.ope_tbl[i].sel;
					return;
				}
			}
			Debug.Assert(false);
			this.level = 13;
		}
		/// <summary>
		/// Same text lookup as the IntStr constructor, with the same level-13 fallback.
		/// </summary>
		public Ope(string str) {
			this.str = str;
			proc = null;
			for (int i = 0; i < Form1.ope_tbl.Length; i++) {
				if (Form1.ope_tbl[i].str == str) {
					level = Form1.ope_tbl[i].level;
					inv = Form1.ope_tbl[i].inv;
					sel = Form1.ope_tbl[i].sel;
					this.proc = null;
					return;
				}
			}
			Debug.Assert(false);
			this.str = str;
			this.level = 13;
		}
		/// <summary>
		/// Like the text lookups above, but keeps the given proc on the operator.
		/// </summary>
		public Ope(IntStr intstr, Proc proc) {
			str = intstr.str;
			this.proc = proc;
			for (int i = 0; i < Form1.ope_tbl.Length; i++) {
				if (Form1.ope_tbl[i].str == str) {
					level = Form1.ope_tbl[i].level;
					inv = Form1.ope_tbl[i].inv;
					sel = Form1.ope_tbl[i].sel;
					return;
				}
			}
			Debug.Assert(false);
			this.level = 13;
		}
		public Ope(string str, Proc proc) {
			this.str = str;
			this.proc = proc;
			for (int i = 0; i < Form1.ope_tbl.Length; i++) {
				if (Form1.ope_tbl[i].str == str) {
					level = Form1.ope_tbl[i].level;
					inv = Form1.ope_tbl[i].inv;
					sel = Form1.ope_tbl[i].sel;
					return;
				}
			}
			Debug.Assert(false);
			this.str = str;
			this.level = 13;
		}
		/// <summary>
		/// Keeps level and sel and flips inv, then looks the text up again by the new triple, so
		/// the result carries the table's text for the inverted operator.
		/// </summary>
		public Ope invert() {
			bool inv;
			if (!this.inv) {
				inv = true;
			} else {
				inv = false;
			}
			Ope ope = new Ope(level, inv, sel);
			return (ope);
		}
	}
	/// <summary>
	/// Pairs an operator with a term; Term.ToString and disp print the operator text directly
	/// before that term.
	/// </summary>
	public class OpeTerm {
		public Ope ope;
		public Term term;
		public OpeTerm(Ope ope, Term term) {
			this.ope = ope;
			this.term = term;
		}
		public OpeTerm() {
		}
	}
	public class OpeVar {
		public Ope ope;
		public Var var;
		public OpeVar(Ope ope, Var var) {
			this.ope = ope;
			this.var = var;
		}
		public OpeVar() {
		}
	}
	/// <summary>
	/// A function-call record: name, owning proc and line, with terms holding the argument
	/// expressions that Term.ToString and disp print.
	/// </summary>
	public class FuncAlloc {
		public string name;
		public Terms terms;
		public Proc proc;
		public int ln;
		public FuncAlloc(string name, Proc proc, int ln) {
			this.name = name;
			this.proc = proc;
			this.ln = ln;
		}
		public FuncAlloc(Proc proc, int ln) {
			this.proc = proc;
			this.ln = ln;
		}
	}

	/// <summary>
	/// Each term's ope is the operator that came before it in the group, and the first term has
	/// none. dangling is the operator that came after the last term and is still waiting for its
	/// right operand.
	/// </summary>
	public class Terms {
		public Terms parent;
		public int level;
		public List<Term> terms;
		public Ope dangling;
		public Proc proc;				//解析にendbangではなくswitch, case, letが使われるとprocを利用して括弧を補う。
		public int ln;

		/// <summary>
		/// The first term's ope is cleared because it opens the group. The operator that followed
		/// it becomes dangling and fixes the group's level.
		/// </summary>
		public Terms(Terms parent, Term term, Ope ope, Proc proc, int ln) {
			terms = new List<Term>();
			if (term != null) {
				term.ope = null;
				terms.Add(term);
			}
			level = ope.level;
			dangling = ope;
			this.parent = parent;
			this.proc = proc;
			this.ln = ln;
		}
		public Terms(Term term, Ope ope, Proc proc, int ln) {		//親を持たないtermsが生成される時は必ずtermはnullのはずだ。
			terms = new List<Term>();
			if (term != null) {
				term.ope = null;
				terms.Add(term);
			}
			level = ope.level;
			dangling = ope;
			this.proc = proc;
			this.ln = ln;
		}
		/// <summary>
		/// Root group with level -1, no parent and no dangling operator.
		/// </summary>
		public Terms(Proc proc, int ln) {
			parent = null;
			level = -1;
			terms = new List<Term>();
			dangling = null;
			this.proc = proc;
			this.ln = ln;
		}

		public override string ToString() {
			string str = null;
			string danglingstr;
			if (dangling != null) {
				danglingstr = dangling.str;
			} else {
				danglingstr = "dangling:null";
			}
			str = string.Format("terms: level({0}), dangling({1}), term:", level, danglingstr);
			foreach (Term t in terms) {
				str += string.Format(" {0}", t);
			}
			return (str);
		}

		/// <summary>
		/// Returns the group that should receive the next operand. Example: a level-1 group with
		/// dangling op1 gets Add(y, op3), where op3 is level 2, and returns a child holding y. Then
		/// child.Add(z, op4), with op4 at level 1, files z under op3 and wraps the child as one
		/// Term. That Term goes to the parent, which attaches op1 to it and makes op4 dangling, so
		/// "y op3 z" becomes a single operand.
		/// </summary>
		public Terms Add(Term term, Ope ope) {
			Terms r;
			Terms newterms = null;
			int termln;
			if (term == null) {
				termln = -1;
			} else {
				termln = term.ln;
			}
			int danglingln = termln;
			if (ope.level == level) {
				// A null term only swaps in the new dangling operator.
				if (term != null) {
					term.ope = dangling;
					terms.Add(term);
				}
				dangling = ope;
				r = this;
			} else if (ope.level > level) {
				// This branch uses termln, so a null term with a higher-level operator gets line -1.
				newterms = new Terms(this, term, ope, proc, termln);
				r = newterms;
			} else {
				// The closing group first takes the last operand under its own dangling operator.
				if (term != null) {
					term.ope = dangling;
					terms.Add(term);
				}
				// The closed group becomes one operand carrying the incoming term's line, or -1
				// when none was given. Re-adding it to the parent can close further groups if the
				// new level is lower still.
				term = new Term(this, null, danglingln);
				r = parent.Add(term, ope);
			}
			return (r);
		}
		public string disp(int level) {
			string str = null;
			string danglingstr;
			if (dangling == null) {
				danglingstr = "none";
			} else {
				danglingstr = dangling.str;
			}
			str = string.Format("terms level({0}): dangling({1})\r\n", level, danglingstr);
			foreach (Term term in terms) {
				str += string.Format("{0}term: {1}\r\n", Uty.space_str(level), term.disp(level + 1));
			}
			return (str);
		}
	}

	/// <summary>
	/// One operand of an expression. ope is the operator placed before it within its group, and the
	/// payload is a variable, a function call, a nested group or an operator-term pair.
	/// </summary>
	public class Term {
		public OpeTerm ope_term;
		public Terms terms;
		public FuncAlloc func_alloc;
		public Var var;
		public LinkFT link;		// leaf of the older FuncTree parser
		public Ope ope;
		public int ln;

		public Term(Var var, Ope ope, int ln) {
			this.var = var;
			this.ope = ope;
			this.ln = ln;
		}

		public Term(FuncAlloc func_alloc, Ope opeint, int ln) {
			this.func_alloc = func_alloc;
			this.ope = opeint;
			this.ln = ln;
		}
		public Term(Terms terms, Ope ope, int ln) {
			this.terms = terms;
			this.ope = ope;
			this.ln = ln;
		}
		public Term(OpeTerm ope_term, Ope ope, int ln) {
			this.ope_term = ope_term;
			this.ope = ope;
			this.ln = ln;
		}
		public Term(int ln) {
			this.ln = ln;
		}

		public override string ToString() {
			string str;
			string ret = null;
			string ope_str;
			string rett;
			string flags;
			Term tmp;

			if (ope != null)
				ope_str = ope.str;
			else
				ope_str = "";
			str = ope_str;

			// ToString checks the payloads in the order ope_term, terms, func_alloc, var, whereas
			// disp checks var first.
			if (ope_term != null) {
				if (str != "") {
					ret = string.Format("{0} {1}{2} <ope_term>", str, ope_term.ope.str, ope_term.term);
				} else {
					ret = string.Format("{0}{1} <ope_term>", ope_term.ope.str, ope_term.term);
				}
			} else if (terms != null) {
				ret = str + " [";
				for (int i = 0; i < terms.terms.Count; i++) {
					tmp = terms.terms[i];
					if (i < terms.terms.Count - 1) {
						ret += string.Format("{0} ", tmp);
					} else {
						ret += string.Format("{0}]", tmp);
					}
				}
				ret += "  <terms>";
			} else if (func_alloc != null) {
				rett = str + " " + func_alloc.name + " (";
				if (func_alloc.terms != null) {
					for (int i = 0; i < func_alloc.terms.terms.Count; i++) {
						if (i < func_alloc.terms.terms.Count - 1) {
							rett += string.Format("{0}, ", func_alloc.terms.terms[i]);
						} else {
							rett += string.Format("{0})", func_alloc.terms.terms[i]);
						}
					}
				} else {
					rett += ") <<<func_alloc->terms is null>>>";
				}
				rett += " <func>";
				ret = rett;
			} else if (var != null) {
				// A variable that is both is_const and est_const gets both flags; ":var" appears
				// only when neither is set.
				flags = "";
				if (var.is_const)
					flags += ":is_const";
				if (var.est_const)
					flags += ":est_const";
				if (!var.is_const && !var.est_const)
					flags += ":var";
				ret = string.Format("{0} {1} <link{2}>", str, var.name, flags);
			} else {
				ret = "none";
			}
			return (ret);
		}
		/// <summary>
		/// Indented multi-line rendering. Each line starts with Uty.space_str(level), and children
		/// are rendered with level + 1, so nesting depth shows as extra indent.
		/// </summary>
		public string disp(int level) {
			string ope_str;
			string rett;
			string ret1;
			string ret2;
			if (var != null) {
				if (ope == null) {
					ope_str = " ";
				} else {
					ope_str = ope.str;
				}
				ret1 = string.Format("{0}{1} var({2})\r\n", Uty.space_str(level), ope_str, var.name);
			} else if (ope_term != null) {
				if (ope == null) {
					ope_str = " ";
				} else {
					ope_str = ope.str;
				}
				ret1 = string.Format("{0}{1} ope_term(ope:{2})\r\n{3}", Uty.space_str(level), ope_str, ope_term.ope.str, ope_term.term.disp(level + 1));
			} else if (func_alloc != null) {
				if (ope == null) {
					ope_str = " ";
				} else {
					ope_str = ope.str;
				}
				rett = string.Format("{0}{1} alloc_func({2})\r\n", Uty.space_str(level), ope_str, func_alloc.name);
				foreach (Term t in func_alloc.terms.terms) {
					rett += t.disp(level + 1);
				}
				ret1 = rett;
			} else if (terms != null) {
				if (ope == null) {
					ope_str = " ";
				} else {
					ope_str = ope.str;
				}
				ret2 = string.Format("{0}{1} terms level({2})\r\n", Uty.space_str(level), ope_str, terms.level);
				foreach (Term t in terms.terms) {
					ret2 += t.disp(level + 1);
				}
				ret1 = ret2;
			} else {
				ret1 = "\r\n";
			}
			return (ret1);
		}
	}

}
