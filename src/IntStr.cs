/*
 * Stores text lines tagged with an integer level and offers two ways to use them. IntStrBT orders
 * IntStr items by level in a binary search tree, and IndentedList records lines at a level that
 * Push and Pop raise and lower, then renders them as text with Uty.space_str of each level in
 * front and a carriage return and line feed after.
 */
using System.Collections.Generic;

namespace BELVIFEN {
    public class IntStr {
        public int level;
        public string str;
        public IntStr(int level, string str) {
            this.level = level;  this.str = str;
        }

        public IntStr() { }
    }

    /// <summary>
    /// A binary search tree keyed on IntStr.level; a node built with the parameterless constructor
    /// stays empty until its first insert fills data.
    /// </summary>
    public class IntStrBT {
        private IntStr data;
        private IntStrBT left;
        private IntStrBT right;

        public IntStrBT() { }

        public IntStrBT(IntStr new_data) {
            data = new_data;
        }

        public void insert(IntStr new_data) {
            if (data == null) { data = new_data; }
            else if (new_data.level < data.level) {
                if (left == null) { left = new IntStrBT(new_data); }
                else { left.insert(new_data); }
            }
            else {
                if (right == null) { right = new IntStrBT(new_data); }
                else { right.insert(new_data); }
            }
        }

        /// <summary>
        /// Builds a new list by in-order traversal (left subtree, this node, right subtree), giving
        /// ascending levels; an empty tree yields an empty list.
        /// </summary>
        public List<IntStr> sort() {
            List<IntStr> ret = null;
            IntStr p_q = null; List<IntStr> list_l = null;
            IntStr p_r = null; List<IntStr> list_r = null;

            ret = new List<IntStr>();
            if (left != null) {
                list_l = left.sort();
                foreach (IntStr p_l in list_l) {
                    p_q = p_l;
                    ret.Add(p_q);
                }
            }
            if (data != null) { ret.Add(data); }
            if (right != null) {
                list_r = right.sort();
                foreach (IntStr p_rr in list_r) {
                    p_r = p_rr;
                    ret.Add(p_r);
                }
            }
            return ret;
        }
    }

    public class IndentedList {
        public List<IntStr> list;
        private int cur_level;
        private int cnt;

        public IndentedList() {
            list = new List<IntStr>();
            cur_level = 0;
        }

        public void Clear() {
            list.Clear();
            cur_level = 0;
            cnt = 0;
        }

        public void Add(string str) {
            if (this != null && list != null) {
                list.Add(new IntStr(cur_level, str));
            }
        }

        /// <summary>
        /// Raises the level stamped on later Add calls; Pop lowers it by one with no lower bound,
        /// and lines already added keep their level.
        /// </summary>
        public void Push() { cur_level++; }

        public void Pop() { cur_level--; }

        /// <summary>
        /// Removes the final line; on an empty list List.RemoveAt throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public void CutLast() { list.RemoveAt(list.Count - 1); }

        public int count() {
            int ret; ret = list.Count;
            return ret;
        }

        public string report() {
            string ret = null;
            IntStr p = null;

            ret = "";
            if (list != null && list.Count != 0) {
                foreach (IntStr itr in list) {
                    p = itr;
                    ret += string.Format("{0}{1}\r\n",
                                   Uty.space_str(p.level),
                                   p.str);
                }
            }
            return ret;
        }
    }
}
