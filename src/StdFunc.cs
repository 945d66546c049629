/*
 * Describes a function by its name, ordered lists of input and output port names, and the Coder
 * attached to it. The counted constructor generates the port names, while the other two start with
 * empty lists and leave the coder unset, and the parameterless one leaves the name unset as well.
 */
using System.Windows.Forms;
using System.Collections.Generic;

namespace BELVIFEN{
	public class StdFunc{
		string _name;
		List<string>	_invar_names;
		List<string>	_outvar_names;
		Coder	_coder;

		public StdFunc(string name, int incnt, int outcnt)
		{
			_name = name;

			_invar_names = new List<string>();
			for(int i=0; i<incnt; i++) { _invar_names.Add(string.Format("in{0}",i+1)); }

			_outvar_names = new List<string>();
			// A single output is named out; two or more become out1, out2 and so on, and zero
			// outputs leave the list empty.
			if(outcnt == 1) { _outvar_names.Add("out"); } 
			else { for(int i=0; i<outcnt; i++) { _outvar_names.Add(string.Format("out{0}",i+1)); } 
			}
		}

		public StdFunc(string name)
		{
			_name = name;

			_invar_names = new List<string>();

			_outvar_names = new List<string>();
		}

		public StdFunc()
		{
			_invar_names = new List<string>();

			_outvar_names = new List<string>();
		}

		public string name 
		{
			get { return _name; }
			set { _name = value; }
		}

		public List<string> invar_names
		{
			get { return _invar_names; }
			set { _invar_names = value; }
		}

		public List<string> outvar_names
		{
			get { return _outvar_names; }
			set { _outvar_names = value; }
		}

		public Coder coder
		{
			get { return _coder; }
			set { _coder = value; }
		}

	}


}
