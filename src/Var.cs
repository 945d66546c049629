/*
 * Classifies one token as a numeric constant, an identifier or an abnormal string by three
 * anchored regexes, setting is_const, is_name, is_abnormal and is_zero and a msg of "const",
 * "name" or "abnormal". Each of the three constructors repeats the same classification and differs
 * only in where the name and proc come from. A Var may also hold sub-vars in vars, forming a tree:
 * unify_vars flattens that tree in place, unstruct returns its leaves without changing it, and
 * first_vars and ToString read it.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace BELVIFEN
{
    public class Var // used only in FuncCtrl
    {
        #region Fields
            // Layer 2
        public string name;
        public bool is_tmp; // is used as (SWITCH!) (first or middle) tmp variable
                            // -> is in NOT output variable
        public AllocProc alloc_proc; // this is used as first link in alloc mode
                       // and not in alloc mode
                       // .. null : in_var
                       //  not null : in

        // allocated first
        public bool is_const;
        public bool est_const; // estimated const

        public bool is_zero;

        // to be allocated
            public bool is_name; // means not a number, is a name
            public bool is_abnormal;
            public string msg; // description of type (const name var abnormal struct)
        public Proc proc; // this->links->proc, used in dive_method only
        #endregion

        #region Var tree Field
        public List<Var> vars; // this->links->proc->links->this->links

        // used to finalize struct into 1-layer
        #endregion

        #region Constructor
        public Var(IntStr int_str)
        {
            /*
                const
                    digit { "." { digit }}
                    digit { "." { digit }} { "E" | "e" | "d"} { ("+" | "-") } digit { digit }

                    "-"  digit { "." { digit }} { "E" | "e" | "d"} { ("+" | "-") } digit { digit }
                ident: [A-Za-z_][A-Za-z0-9_]*  // means a wire declared as 'in', 'out' or 'wire'
            */ 

            string name = int_str.str;

            this.name = name;
            // IsConst accepts an optional sign, digits, an optional fraction, an optional exponent
            // with letter e, d or b, and an optional trailing e: 12, -3.5, 1.5e-3, 2d4 and 1e all
            // match, while .5 and 1abc do not.
            Regex IsConst = new Regex(@"^[\-\+]?[0-9]+(\.[0-9]*)?([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            // IsName accepts a letter or underscore followed by letters, digits or underscores,
            // e.g. _a1; a token matching neither pattern, such as a.b, falls to the abnormal
            // branch.
            Regex IsName = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            // The pattern is anchored at both ends, so only constants whose digits are all zeros
            // are flagged as zero.
            Regex IsZeroConst = new Regex(@"^0+(\.0*)?([eEdDbB][\+\-]?[0-9]+)?[eE]?$");

                // Layer 2
            this.proc = null;
            // msg starts as the raw name and is replaced by the classification word in whichever
            // branch is taken.
            this.msg = name;
            if(IsConst.IsMatch(name))
            {
                this.is_const = true;
                this.is_name = false;
                this.is_abnormal = false;


                // additional
                if(IsZeroConst.IsMatch(name))
                {
                    // IsZeroConst has no sign part and ignores exponent digits: 0, 000.0 and 0e5
                    // are zero, while -0 and 007 are constants that are not flagged zero.
                    this.is_zero = true;
                }
                else
                {
                    this.is_zero = false;
                }

                this.msg = "const";
            }
            else if(IsName.IsMatch(name))
            {
                this.is_const = false;
                this.is_name = true;
                this.is_abnormal = false;
                this.is_zero = false;

                this.msg = "name";
            }
            else // otherwise
            {
                this.is_const = false;
                this.is_name = false;
                this.is_abnormal = true;
                this.is_zero = false;

                this.msg = "abnormal";
            }
        } // Constructor

        // for unit_tests
        public Var(string name)
        {
            // Same classification as the IntStr constructor, but from a plain string and with proc
            // left null.
            Regex IsConst = new Regex(@"^[\-\+]?[0-9]+(\.[0-9]*)?([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            Regex IsName = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            Regex IsZeroConst = new Regex(@"^0+(\.0*)?([eEdDbB][\+\-]?[0-9]+)?[eE]?$");

                // Layer 1
            this.name = name;

                // Layer 2
            this.proc = null;
            this.msg = name;
            if(IsConst.IsMatch(name))
            {
                this.is_const = true;
                this.is_name = false;
                this.is_abnormal = false;

                // additional
                if(IsZeroConst.IsMatch(name))
                {
                    this.is_zero = true;
                }
                else
                {
                    this.is_zero = false;
                }

                this.msg = "const";
            }
            else if(IsName.IsMatch(name))
            {
                this.is_const = false;
                this.is_name = true;
                this.is_abnormal = false;
                this.is_zero = false;

                this.msg = "name";
            }
            else // otherwise
            {
                this.is_const = false;
                this.is_name = false;
                this.is_abnormal = true;
                this.is_zero = false;

                this.msg = "abnormal";
            }
        }

        public Var(string name, Proc proc)
        {
            // Same classification again, also recording the given proc.
            Regex IsConst = new Regex(@"^[\-\+]?[0-9]+(\.[0-9]*)?([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            Regex IsName = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            Regex IsZeroConst = new Regex(@"^0+(\.0*)?([eEdDbB][\+\-]?[0-9]+)?[eE]?$");

                // Layer 1
            this.name = name;

                // Layer 2
            this.proc = proc;
            this.msg = name;
            if(IsConst.IsMatch(name))
            {
                this.is_const = true;
                this.is_name = false;
                this.is_abnormal = false;

                // additional
                if(IsZeroConst.IsMatch(name))
                {
                    this.is_zero = true;
                }
                else
                {
                    this.is_zero = false;
                }

                this.msg = "const";
            }
            else if(IsName.IsMatch(name))
            {
                this.is_const = false;
                this.is_name = true;
                this.is_abnormal = false;
                this.is_zero = false;

                this.msg = "name";
            }
            else // otherwise
            {
                this.is_const = false;
                this.is_name = false;
                this.is_abnormal = true;
                this.is_zero = false;

                this.msg = "abnormal";
            }
        }
        #endregion Constructor

        #region Var tree Methods

        /* for Semantics */
        public override string ToString()
        {
            // str starts as null; concatenating onto null yields just the added text, but a Var
            // whose vars list is empty returns null.
            String str = null;
            if(vars != null)
            {
                foreach(Var var in vars)
                {
                    // Each sub-var's text, a leaf's name plus CRLF or its own nested text, is
                    // prefixed by two spaces at this level.
                    str = str + String.Format("  {0}", var);
                }
            }
            else
            {
                str = str + name + "\r\n";
            }
            return str;
        }

        public void copy(Var var)
        {
            // Field-by-field assignment: afterwards vars is the same list object in both Vars, so
            // a change to one Var's list shows in the other.
            this.name = var.name;
            this.is_tmp = var.is_tmp;
            this.alloc_proc = var.alloc_proc;
            this.is_const = var.is_const;
            this.is_zero = var.is_zero;
            this.is_name = var.is_name;
            this.is_abnormal = var.is_abnormal;
            this.msg = var.msg;
            this.proc = var.proc;
            this.vars = var.vars;
        }

        // used after dive_method of semantics check
        public Var unify_vars()
        {
            List<Var> vars = null;

            if(this.vars == null)
            {
                return this;
            }

            vars = new List<Var>();

            foreach(Var tmp_var in this.vars)
            {
                if(tmp_var.vars == null)
                {
                    vars.Add(tmp_var);
                }
                else
                {
                    // The recursive call is made for its effect: it replaces tmp_var.vars with a
                    // flat list of leaves, which are then appended here; its return value is not
                    // used.
                    tmp_var.unify_vars();
                    foreach(Var var_in_tmp_var in tmp_var.vars)
                    {
                        vars.Add(var_in_tmp_var);
                    }
                }
            }

            // Example: a with vars [b, c], where c has [d, e], ends with a.vars = [b, d, e]; a
            // tree reducing to one leaf returns that leaf instead of this, and an empty vars list
            // leaves this with an empty list.
            this.vars = vars;
            if(this.vars.Count == 1)
            {
                return this.vars[0];
            }
            return this;
        }

        // for gen_link_wire
        public List<Var> unstruct()
        {
            // Unlike unify_vars this builds a new list and leaves the tree unchanged; a leaf
            // yields a one-element list of itself and null entries are skipped, so c with [d, e]
            // gives [d, e].
            List<Var> vars = new List<Var>();

            if(this.vars == null)
            {
                vars.Add(this);
                return vars;
            }
            foreach(Var tmp_var in this.vars)
            {
                if(tmp_var == null)
                {
                    continue;
                }
                List<Var> tmp_vars = tmp_var.unstruct();
                foreach(Var unstructed_var in tmp_vars)
                {
                    vars.Add(unstructed_var);
                }
            }

            return vars;
        }

        public Var first_vars()
        {
            if(this.vars != null)
            {
                // Only the first sub-var is returned; an empty vars list makes this index throw
                // ArgumentOutOfRangeException.
                return this.vars[0];
            }
            return this;
        }
        #endregion Var tree Methods
    }
}
