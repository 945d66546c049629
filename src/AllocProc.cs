/*
 * Groups a name, input and output Var lists, a str and a line number ln. The constructors that
 * take an outvar make it the first output and set that Var's alloc_proc to this object, so the var
 * and the object refer to each other.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
    public class AllocProc
    {
        #region Fields
        public string name;
        public List<Var> invars;
        public List<Var> outvars;
        public string str;
        public int ln;
        #endregion

        #region Constructors
        public AllocProc(int ln)
        {
            this.ln = ln;
            invars = new List<Var>();
            outvars = new List<Var>();
        }

        public AllocProc(Var outvar, int ln)
        {
            this.ln = ln;
            invars = new List<Var>();
            outvars = new List<Var>();
            outvars.Add(outvar);
            outvar.alloc_proc = this;
        }

        public AllocProc(Var outvar, string name, int ln)
        {
            this.ln = ln;
            this.name = name;
            invars = new List<Var>();
            outvars = new List<Var>();
            outvars.Add(outvar);
            outvar.alloc_proc = this;
        }
        #endregion
    }
}
