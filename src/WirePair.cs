/*
 * Links a wire outside a module to its counterpart inside it and records the link in both wires
 * and in the module's port lists. When io is true the external wire feeds the local one: the pair
 * goes into the external wire's outports, becomes the local wire's inport and joins
 * module.inports. When io is false the roles reverse and it joins module.outports. The third
 * constructor does none of this and leaves module unset.
 */
using System.Runtime.InteropServices;

namespace BELVIFEN
{
    public class WirePair
    {
        #region Fields
        private Module _module;

        private Wire _external; // this is OUTSIDE of the module definition
        private Wire _local; // this is INSIDE of the module definition
        private bool _io; //true: in->g->out false: out->g->in
        #endregion

        #region Constructors
        public WirePair(Module module, 
            [MarshalAs(UnmanagedType.U1)] bool io, 
            Wire external, string name)
        {
            _module = module;
            _external = external;
            _io = io;

            if (io)
            {
                // In both branches of this constructor the new local wire copies external, so
                // external must not be null.
                _local = new Wire(name, module);
                _local.copy(_external);

                _external.outports.Add(this);
                _local.inport = this;

                // directly used only
                module.inports.Add(this);
            }
            else
            {
                _local = new Wire(name, module);
                _local.copy(external);

                _local.outports.Add(this);
                _external.inport = this;

                // directly used only
                module.outports.Add(this);
            }
        }
        public WirePair(Module module, 
            [MarshalAs(UnmanagedType.U1)] bool io, 
            Wire external, Wire local)
        {
            _module = module;

            _external = external;
            _local = local;
            _io = io;

            if (io)
            {
                _external.outports.Add(this);
                // A null local is replaced by a wire named dummy, created after external's
                // outports are updated, and then given external's properties; for io false the
                // same is done for a null external, which copies local, so local must then be
                // non-null.
                if (local == null)
                {
                    _local = new Wire("dummy", module);
                }
                _local.inport = this;
                _local.copy(_external);

                module.inports.Add(this);
            }
            else
            {
                _local.outports.Add(this);
                if (external == null)
                {
                    _external = new Wire("dummy", module);
                }
                _external.inport = this;
                _external.copy(local);

                module.outports.Add(this);
            }
        }

        public WirePair([MarshalAs(UnmanagedType.U1)] bool io)
        {
            _external = null;
            _local = null;
            _io = io;
        }
        #endregion Constructors

        #region Accessors
        public Wire external 
        {
            get { return _external; }
            set { _external = value; }
        }


        public Wire local 
        {
            get { return _local; }
            set { _local = value; }
        }


        public bool io 
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return _io; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { _io = value; }
        }

        public Module module 
        {
            get { return _module; }
            set { _module = value; }
        }
        #endregion
    }
}
