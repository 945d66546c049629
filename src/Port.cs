/*
 * Holds a named attachment point carrying a Link, with references to a Func and a parent Func; the
 * properties just read and write the private fields. The constructors differ only in which fields
 * they fill: the ones taking a Link set link, and the one taking a Func is the only one that sets
 * parent.
 */
using System;

namespace BELVIFEN {
    public class Port {
        // private region
        private string _name;
        private Link _link;
        private Func _func;
        private Func _parent;
        /// <summary>
        /// No constructor sets level, so it starts at 0.
        /// </summary>
        public int level;

        public Port(string name, Link link) {
            this._name = name;
            this._link = link;
            this._func = null;
        }

        public Port(Link link) {
            this._name = "";
            this._link = link;
            this._func = null;
        }

        public Port(string name, Func parent) {
            this._name = name;
            this._link = null;
            this._func = null;
            this._parent = parent;
        }

        public Port(string name) {
            this._name = name;
            this._link = null;
            this._func = null;
        }

        public Port() {

        }
        // public properties
        public string name {
            get {
                string ret = _name; return ret;
            }
            set { _name = value; }
        }
        public Link link {
            get {
                Link ret = _link; return ret;
            }
            set { _link = value; }
        }
        public Func func {
            get {
                Func ret = _func; return ret;
            }
            set { _func = value; }
        }
        public Func parent {
            get {
                Func ret = _parent; return ret;
            }
            set { _parent = value; }
        }
    }
}
