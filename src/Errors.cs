/*
 * Collects errors and warnings in one shared list, each tagged with an int index. Separate
 * counters record how many of each were added, and Clear empties the list and both counters.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BELVIFEN {
	public class Errors {
		public int errors;
		public int warning;
		public List<IntStr> err_msgs;
		public Errors() {
			errors = 0;
			warning = 0;
			err_msgs = new List<IntStr>();
		}
		public void Clear() {
			err_msgs.Clear();
			errors = 0;
			warning = 0;
		}
		public void Add(int idx, string msg) {
			err_msgs.Add(new IntStr(idx, msg));
			errors++;
		}
		public void add_warning(int idx, string msg) {
			err_msgs.Add(new IntStr(idx, msg));
			warning++;
		}
	}
}
