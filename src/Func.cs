using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace BELVIFEN
{
    // The coders of Coders.cs share this signature: they build the nodes of one func in the given
    // module and return true once the func is done.
    public delegate bool Coder(Module module, Func func, IndentedList list, Eiviron eiviron, Errors coder_errors);

    public class Func
    {
        public string name;
        public int id;
        public List<Port> inports;
        public List<Port> outports;
        public List<Func> funcs; //contained funcs

        /* for modules */
        public Module module; // description of the module defined by this func
        public Coder coder;   // builds this func: a standard function's coder, or fd_coder for a procedure

        /* flags */
        public bool module_made;
        public bool done;

        public int ln;

        public Func(string name, int ln)
        {
            this.name = name;

            this.module = null;
            this.ln = ln;
            this.id = Uty.unique_func_id();
            this.inports = new List<Port>();
            this.outports = new List<Port>();
            this.funcs = new List<Func>();
        }

        // Recursion Check
        [return: MarshalAs(UnmanagedType.U1)]
        public bool rec_check(List<Func> funcs, IndentedList list, Errors errors)
        {
            // A func already on the call path means a cycle, and it is reported once with the
            // func's line.
            if(funcs.Contains(this))
            {
                // "called recursivly" is for spec-rule definition, do not change it
                errors.Add(ln, string.Format("{0} called recursivly", name));
                return true;
            }

            // The list is the current call path: this func is pushed before its own contained
            // funcs are walked and popped afterwards.
            funcs.Add(this);
            foreach(Func func in this.funcs)
            {
                if(func == this)
                {
                    continue;
                }
                if(func.rec_check(funcs, list, errors))
                {
                    return true;
                }
            }
            funcs.RemoveAt(funcs.Count - 1);
            return false;
        }
    }
}
