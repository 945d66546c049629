/*
 * Models a tree of named functions, each with a nesting level, input and output port names, and a
 * list of allocation records. A TFunc points to its parent and holds its children in two separate
 * fields that nothing here keeps in step, so a caller adding a child must also set that child's
 * parent. Each AllocTF names a function by string and lists the link names wired to that
 * function's inputs and outputs.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
    public class TFunc
    {
        private string _name;
        private int _level;
        private List<string> _inport_names;
        private List<string> _outport_names;
        private List<AllocTF> _alloc_tfs;
        private TFunc _parent;
        private List<TFunc> _children;

        /// <summary>
        /// Creates all four lists empty but leaves parent null, which marks a root; name stays null
        /// and level zero until set.
        /// </summary>
        public TFunc()
        {
            this._inport_names = new List<string>();
            this._outport_names = new List<string>();
            this._children = new List<TFunc>();
            this._alloc_tfs = new List<AllocTF>();
        }

        public string name
        {
            get
            {
                return _name;
            }
            set
            {
                _name = value;
            }
        }

        public int level
        {
            get
            {
                return _level;
            }
            set
            {
                _level = value;
            }
        }

        public List<string> inport_names
        {
            get
            {
                return _inport_names;
            }
            set
            {
                _inport_names = value;
            }
        }

        public List<string> outport_names
        {
            get
            {
                return _outport_names;
            }
            set
            {
                _outport_names = value;
            }
        }

        public List<AllocTF> alloc_tfs
        {
            get
            {
                return _alloc_tfs;
            }
            set
            {
                _alloc_tfs = value;
            }
        }

        /// <summary>
        /// Null for a root node, and not filled in automatically when this node is added to another
        /// node's children.
        /// </summary>
        public TFunc parent
        {
            get
            {
                return _parent;
            }
            set
            {
                _parent = value;
            }
        }

        public List<TFunc> children
        {
            get
            {
                return _children;
            }
            set
            {
                _children = value;
            }
        }

    }


    /// <summary>
    /// Refers to its function only through tfunc_name, so the caller must look up the matching
    /// TFunc by that string.
    /// </summary>
    public class AllocTF
    {
        private string _tfunc_name;
        private List<string> _inlink_names;
        private List<string> _outlink_names;

        public AllocTF(string tfunc_name)
        {
            this._tfunc_name = tfunc_name;
            this._inlink_names = new List<string>();
            this._outlink_names = new List<string>();
        }

        /// <summary>
        /// Leaves tfunc_name null, while both link-name lists still start empty.
        /// </summary>
        public AllocTF()
        {
            this._inlink_names = new List<string>();
            this._outlink_names = new List<string>();
        }

        public string tfunc_name
        {
            get
            {
                return _tfunc_name;
            }
            set
            {
                _tfunc_name = value;
            }
        }

        public List<string> inlink_names
        {
            get
            {
                return _inlink_names;
            }
            set
            {
                _inlink_names = value;
            }
        }

        public List<string> outlink_names
        {
            get
            {
                return _outlink_names;
            }
            set
            {
                _outlink_names = value;
            }
        }

    }


}
