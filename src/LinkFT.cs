/*
 * Classifies an operand token as a numeric constant, an identifier or an abnormal string, and lets
 * operands be grouped into a tree through links. Each constructor runs the same two regexes over
 * the text and sets the flags to match; for numbers, msg becomes "const". A node whose links is
 * set is a group. unify_links flattens such a group in place down to its leaves, while unstruct
 * collects the leaves without changing anything.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace BELVIFEN
{
    public class LinkFT
    {
        public string name;
        public bool is_tmp;
        public AllocFT alloc_ft;  // は関連する確保
        public bool is_const;     // 定値命令のとき
        public bool est_const;    // 推定される定値命令
        public bool is_zero;      // 定値が0の時
        public bool is_name;      // 名前をもつ時(const以外)
        public bool is_abnormal;  // 異常な値をもつとき
        public string msg;
        public int line_idx;
        public FuncTree func;
        /// <summary>
        /// Holds the child operands when this node stands for a group; null marks a leaf, and the
        /// tree methods below treat null and an empty list differently.
        /// </summary>
        public List<LinkFT> links;

        /// <summary>
        /// Takes the text from int_str.str and stores int_str.level in line_idx.
        /// </summary>
        public LinkFT(IntStr int_str)
        {
            string str = null;
            Regex rs = null;
            string r = null;
            Regex ra = null;
            str = int_str.str;
            int lexlevel = int_str.level;
            name = str;
            // Matches an optional sign, then digits with an optional fraction, an optional
            // exponent started by e, d or b, and an optional trailing e; group 1 is the mantissa.
            // "3", "-1.5", "2.d+4" and "0.0e5" match, but ".5" does not, because a leading digit
            // is required.
            rs = new Regex(@"^([\-\+]?[0-9]+([\.][0-9]*)?)([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            // Keeps only group 1, so the exponent is dropped before the zero test.
            r = @"$1";
            // Accepts a letter or underscore followed by letters, digits or underscores.
            ra = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            line_idx = lexlevel;
            func = null;
            msg = str;

            if (rs.IsMatch(str))
            {
                is_const = true;
                is_name = false;
                is_abnormal = false;

                // Only the mantissa decides is_zero: "0.0e5" reduces to "0.0" and sets it, while
                // "1.5d-3" reduces to "1.5" and does not.
                if (Uty.str2f(rs.Replace(str, r)) == 0.0)
                {
                    is_zero = true;
                }
                else
                {
                    is_zero = false;
                }

                msg = "const";
            }
            else if (ra.IsMatch(str))
            {
                is_const = false;
                is_name = true;
                is_abnormal = false;
                is_zero = false;
            }
            else
            {
                // Text that is neither a number nor an identifier, such as "a.b" or "x(1)", is
                // flagged abnormal, and msg keeps the raw text.
                is_const = false;
                is_name = false;
                is_abnormal = true;
                is_zero = false;
            }
        }

        /// <summary>
        /// Classifies the text the same way as the IntStr constructor; with no source line given,
        /// line_idx is -1.
        /// </summary>
        public LinkFT(string name)
        {
            string str = name;
            Regex rs = null;
            string r = null;
            Regex ra = null;
            this.name = name;
            rs = new Regex(@"^([\-\+]?[0-9]+([\.][0-9]*)?)([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            r = @"$1";
            ra = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            line_idx = -1;
            func = null;
            msg = name;

            if (rs.IsMatch(str))
            {
                is_const = true;
                is_name = false;
                is_abnormal = false;

                if (Uty.str2f(rs.Replace(str, r)) == 0.0)
                {
                    is_zero = true;
                }
                else
                {
                    is_zero = false;
                }

                msg = "const";
            }
            else if (ra.IsMatch(str))
            {
                is_const = false;
                is_name = true;
                is_abnormal = false;
                is_zero = false;
            }
            else
            {
                is_const = false;
                is_name = false;
                is_abnormal = true;
                is_zero = false;
            }
        }

        public LinkFT(string name, int line_idx)
        {
            string str = name;
            Regex rs = null;
            string r = null;
            Regex ra = null;
            this.name = name;
            rs = new Regex(@"^([\-\+]?[0-9]+([\.][0-9]*)?)([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            r = @"$1";
            ra = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            this.line_idx = line_idx;
            func = null;
            msg = name;

            if (rs.IsMatch(str))
            {
                is_const = true;
                is_name = false;
                is_abnormal = false;

                if (Uty.str2f(rs.Replace(str, r)) == 0.0)
                {
                    is_zero = true;
                }
                else
                {
                    is_zero = false;
                }

                msg = "const";
            }
            else if (ra.IsMatch(str))
            {
                is_const = false;
                is_name = true;
                is_abnormal = false;
                is_zero = false;
            }
            else
            {
                is_const = false;
                is_name = false;
                is_abnormal = true;
                is_zero = false;
            }
        }

        public LinkFT(string name, int line_idx, FuncTree func)
        {
            string str = name;
            Regex rs = null;
            string r = null;
            Regex ra = null;
            this.name = name;
            rs = new Regex(@"^([\-\+]?[0-9]+([\.][0-9]*)?)([eEdDbB][\+\-]?[0-9]+)?[eE]?$");
            r = @"$1";
            ra = new Regex(@"^[a-zA-Z_][a-zA-Z0-9_]*$");
            this.line_idx = line_idx;
            this.func = func;
            msg = name;

            if (rs.IsMatch(str))
            {
                is_const = true;
                is_name = false;
                is_abnormal = false;

                if (Uty.str2f(rs.Replace(str, r)) == 0.0)
                {
                    is_zero = true;
                }
                else
                {
                    is_zero = false;
                }

                msg = "const";
            }
            else if (ra.IsMatch(str))
            {
                is_const = false;
                is_name = true;
                is_abnormal = false;
                is_zero = false;
            }
            else
            {
                is_const = false;
                is_name = false;
                is_abnormal = true;
                is_zero = false;
            }
        }

        /// <summary>
        /// Renders a leaf as its name followed by CRLF. A group is rendered as each child's text
        /// prefixed with two spaces, recursively. A group whose links list is empty returns null,
        /// because msg is never assigned.
        /// </summary>
        public override string ToString()
        {
            string msg = null;
            msg = null;

            if (links != null)
            {
                foreach (LinkFT link in links)
                {
                    msg += string.Format("  {0}", link);
                }
            }
            else
            {
                msg += string.Concat(name, "\r\n");
            }

            string str = msg;
            return str;
        }
        /// <summary>
        /// Copies the fields from link. links and alloc_ft are assigned by reference, so both nodes
        /// then share one child list and one allocation.
        /// </summary>
        public void copy(LinkFT link)
        {
            name = link.name;
            is_tmp = link.is_tmp;
            alloc_ft = link.alloc_ft;
            is_const = link.is_const;
            is_zero = link.is_zero;
            is_name = link.is_name;
            is_abnormal = link.is_abnormal;
            msg = link.msg;
            line_idx = link.line_idx;
            func = link.func;
            links = link.links;
        }
        /// <summary>
        /// Replaces links with the leaves beneath it, flattening each child group first, so
        /// afterwards every entry has links == null; entries must be non-null. Returns the one leaf
        /// when exactly one remains, otherwise this. For A{B{C,D},E}, A.links becomes [C,D,E] and A
        /// is returned; for A{B{C}}, C is returned.
        /// </summary>
        public LinkFT unify_links()
        {
            List<LinkFT> ls = null;
            ls = null;
            LinkFT ret = null;

            if (links == null)
            {
                ret = this;
                return ret;
            }

            ls = new List<LinkFT>();

            foreach (LinkFT l in links)
            {
                if (l.links == null)
                {
                    ls.Add(l);
                }
                else
                {
                    // Flattens the child's own links first, so the entries copied next are leaves;
                    // the return value is not needed because l.links has already been replaced.
                    l.unify_links();

                    foreach (LinkFT x in l.links)
                    {
                        ls.Add(x);
                    }
                }
            }

            links = ls;

            if (links.Count == 1)
            {
                ret = links[0];
            }
            else
            {
                ret = this;
            }

            return ret;
        }

        /// <summary>
        /// Collects the leaves in depth-first order without changing the tree, skipping null
        /// entries. A leaf yields a list holding only itself; a group with an empty links list
        /// yields an empty list.
        /// </summary>
        public List<LinkFT> unstruct()
        {
            List<LinkFT> ret = null;
            ret = new List<LinkFT>();
            List<LinkFT> a = null;
            a = null;

            if (links != null)
            {
                foreach (LinkFT link in links)
                {
                    if (link == null)
                    {
                        continue;
                    }

                    a = link.unstruct();

                    foreach (LinkFT l1 in a)
                    {
                        ret.Add(l1);
                    }
                }
            }
            else
            {
                ret.Add(this);
            }

            List<LinkFT> result = ret;
            return result;
        }
        /// <summary>
        /// Looks one level down only: returns the first child of a group, or this for a leaf. An
        /// empty links list makes links[0] throw ArgumentOutOfRangeException.
        /// </summary>
        public LinkFT first_links()
        {
            LinkFT ret;

            if (links != null)
            {
                ret = links[0];
            }
            else
            {
                ret = this;
            }

            return ret;
        }
    }
}
