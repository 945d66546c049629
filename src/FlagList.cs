/*
 * Collects single-bit flag wires into a list and then combines them into one wire, with each
 * combination step emitted as a gate on a Module. Callers fill the list with add, make or the
 * add_and/add_and_not helpers. The helpers fold constant inputs away before emitting a gate. unify
 * then ORs the collected flags pairwise into one result, optionally writing it into a given target
 * wire. make and unify share one counter, so every wire they generate gets a distinct "{name}_{n}"
 * name.
 */
using System;
using System.Collections.Generic;

namespace BELVIFEN
{
    public class FlagList
    {
        private List<Wire> _flags;
        private Module _module;
        /// <summary>
        /// Optional target wire; when set, unify writes its final result into this wire instead of
        /// returning a generated one.
        /// </summary>
        private Wire           _last;
        private IndentedList   _list;
        private Eiviron        _eiviron;
        private string         _name;
        /// <summary>
        /// Next suffix for generated wire names, shared by make and unify so names never repeat
        /// within one list.
        /// </summary>
        private int            _nflag;

        public FlagList(Module module, Wire last, string name, IndentedList list, Eiviron eiviron)
        {
            _flags = new List<Wire>();
            _module= module;
            _last  = last;
            _list  = list;
            _eiviron = eiviron;
            _name  = name;
            _nflag = 0;
        }
        public FlagList(Module module, string name, IndentedList list, Eiviron eiviron)
        {
            _flags = new List<Wire>();
            _module= module;
            _last  = null;
            _list  = list;
            _eiviron = eiviron;
            _name  = name;
            _nflag = 0;
        }
        public int count {
            get {
                int n = _flags.Count;
                return n;
            }
        }
        /// <summary>
        /// Creates a fresh flag wire named from the list name and counter and appends it, so the
        /// caller can drive it; for example, list "f" yields "f_0", then "f_1".
        /// </summary>
        public Wire make()
        {
            Wire w = null;
            int n = _nflag;
            _nflag++;
            w = new Wire(String.Format("{0}_{1}", _name, n), true, 0, 1, 0, _module);
            _flags.Add(w);
            return w;
        }
        /// <summary>
        /// Skips null and wires already present, so the same flag is never ORed twice.
        /// </summary>
        public void add(Wire wire)
        {
            if (wire != null && !_flags.Contains(wire)) {
                _flags.Add(wire);
            }
        }
        /// <summary>
        /// A zero-width wire with zero bias counts as constant false and one with nonzero bias as
        /// constant true. A null or false input makes the AND false, so nothing is added. A true
        /// input reduces the result to the other wire. Only two real wires produce an AND gate into
        /// a new flag.
        /// </summary>
        public void add_and(Wire in1, Wire in2)
        {
            if      (in1 == null || (in1.width == 0 && in1.bias == 0) || (in2 == null || (in2.width == 0 && in2.bias == 0))) {
                /* nothing */
            }
            else if (in1 != null && in1.width == 0 && in1.bias != 0) {
                this.add(in2);
            }
            else if (in2 != null && in2.width == 0 && in2.bias != 0) {
                this.add(in1);
            }
            else {
                _module.and(this.make(), in1, in2);
            }
        }
        /// <summary>
        /// Same folding as the other overload, but the AND gate is emitted on the given module,
        /// while the result wire from make still belongs to this list's own module.
        /// </summary>
        public void add_and(Module module, Wire in1, Wire in2)
        {
            if      (in1 == null || (in1.width == 0 && in1.bias == 0) || (in2 == null || (in2.width == 0 && in2.bias == 0))) {
                /* nothing */
            }
            else if (in1 != null && in1.width == 0 && in1.bias != 0) {
                this.add(in2);
            }
            else if (in2 != null && in2.width == 0 && in2.bias != 0) {
                this.add(in1);
            }
            else {
                module.and(this.make(), in1, in2);
            }
        }
        public void add_and_not(Wire in1, Wire in2)
        {
            // AND-NOT is false when in1 is false or in2 is constant true; a constant-true in1
            // leaves the inverse of in2, and a null or false in2 leaves just in1.
            if      (in1 == null || (in1.width == 0 && in1.bias == 0) || (in2 != null && (in2.width == 0 && in2.bias != 0))) {
                /* nothing */
            }
            else if (in1 != null && in1.width == 0 && in1.bias != 0) {
                this.add(in2 == null ? in1 : _module.not(in2));
            }
            else if (in2 == null || (in2.width == 0 && in2.bias == 0)) {
                this.add(in1);
            }
            else {
                _module.and_not(this.make(), in1, in2);
            }
        }
        /// <summary>
        /// Same folding as the other overload, but the NOT and AND-NOT gates are emitted on the
        /// given module.
        /// </summary>
        public void add_and_not(Module module, Wire in1, Wire in2)
        {
            if      (in1 == null || (in1.width == 0 && in1.bias == 0) || (in2 != null && (in2.width == 0 && in2.bias != 0))) {
                /* nothing */
            }
            else if (in1 != null && in1.width == 0 && in1.bias != 0) {
                this.add(in2 == null ? in1 : module.not(in2));
            }
            else if (in2 == null || (in2.width == 0 && in2.bias == 0)) {
                this.add(in1);
            }
            else {
                module.and_not(this.make(), in1, in2);
            }
        }

        /// <summary>
        /// Reduces the flags to one wire by ORing neighbours pass by pass and replaces the list
        /// contents with each pass's results. With five flags and no target: [f0|f1, f2|f3, f4],
        /// then [(f0|f1)|(f2|f3), f4], then a single OR, which is returned. With a target set, the
        /// pass that leaves two wires ORs them straight into the target. With one flag and no
        /// target, that flag itself is returned.
        /// </summary>
        public Wire unify()
        {
            Wire w = null;
            if      (_flags.Count == 0) {
                _last = null;
                return null;
            }
            else if (_last != null && _flags.Count == 1) {
                _module.let(_last, _module.mod_wire(_flags[0]));
                w = _last;
            }
            else {
                List<Wire> wires = new List<Wire>();
                while (_flags.Count > 1) {
                    if (_last != null && _flags.Count == 2) {
                        _module.or(_last, _flags[0], _flags[1]);
                        w = _last;
                        return w;
                    }
                    wires.Clear();
                    // An odd wire left at the end of a pass is carried unchanged into the next
                    // pass.
                    for (int i=0; i<_flags.Count; i+=2) {
                        if (i < _flags.Count - 1) {
                            int n = _nflag;
                            _nflag++;
                            w = _module.or(String.Format("{0}_{1}", _name, n),
                                                _flags[i], _flags[i+1]);
                            wires.Add(w);
                        }
                        else {
                            wires.Add(_flags[i]);
                        }
                    }
                    _flags.Clear();
                    foreach (Wire wire in wires) {
                        _flags.Add(wire);
                    }
                }
                w = _flags[0];
            }

            return w;
        }
        /// <summary>
        /// Like unify(), but the final wire is always a new wire with the given name. A single flag
        /// is copied into a new wire with that name and assigned to it, and the last two wires are
        /// ORed into it. Intermediate ORs still use the list's own name and counter.
        /// </summary>
        public Wire unify(string name)
        {
            Wire w;
            List<Wire> wires;
            w = null;
            wires = null;
            Wire w1, w2;
            w1 = null;
            w2 = null;
            if      (_flags.Count == 0) {
                _last = null;
                return null;
            }
            else if (_flags.Count == 1) {
                w1 = new Wire(name, _module);
                w1.copy(_flags[0]);
                _module.let(w1, _module.mod_wire(_flags[0]));
                w = w1;
            }
            else {
                wires = new List<Wire>();
                while (_flags.Count > 1) {
                    if (_flags.Count == 2) {
                        w1 = _module.or(name, _flags[0], _flags[1]);
                        w = w1;
                        return w;
                    }
                    wires.Clear();
                    for (int i=0; i<_flags.Count; i+=2) {
                        if (i < _flags.Count - 1) {
                            int n = _nflag;
                            _nflag++;
                            w2 = _module.or(String.Format("{0}_{1}", _name, n),
                                                 _flags[i], _flags[i+1]);
                            wires.Add(w2);
                        }
                        else {
                            wires.Add(_flags[i]);
                        }
                    }
                    _flags.Clear();
                    foreach (Wire wire in wires) {
                        _flags.Add(wire);
                    }
                }
                w = _flags[0];
            }

            return w;
        }
        /// <summary>
        /// Stores the target for this and later unify() calls, because _last is not reset
        /// afterwards unless the list is empty.
        /// </summary>
        public Wire unify(Wire last)
        {
            _last = last;
            Wire w = this.unify();
            return w;
        }
        /// <summary>
        /// Removes null and constant-false flags. After each removal the scan restarts, because
        /// changing a List during foreach invalidates its enumerator.
        /// </summary>
        public void clean()
        {
            bool   again;
            do {
                again = false;
                foreach (Wire flag in _flags) {
                    if (flag == null || (flag.width == 0 && flag.bias == 0)) {
                        _flags.Remove(flag);
                        again = true;
                        break;
                    }
                }
            } while (again == true);
        }
    }
}
