/*
 * Holds the compile entry settings: the entry procedure name, the input links supplied by the
 * caller, and the per-inport links matched against the entry procedure's declared inports. make
 * picks the entry procedure and rebuilds inports by matching each inport name against inlinks. It
 * then opens an EntryEditor dialog unless nonstop is set and every inport found a match.
 * set_inports does the same matching without a dialog and fills in default precision values. clear
 * resets every field for reuse.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BELVIFEN {
	public class CompileCommons {
		public string entry;
		public Proc proc_entry;
		public List<Link> inlinks;
		public List<Link> inports;
		public bool nonstop;
		public string msg;
		public string fname;
		public Eiviron eiviron;

		public CompileCommons(string entry) {
			this.entry = entry;
			inlinks = new List<Link>();
			inports = new List<Link>();
			nonstop = false;
		}

		public CompileCommons() {
			inlinks = new List<Link>();
			inports = new List<Link>();
			nonstop = false;
		}

		public bool make(Proc proc, IndentedList list) {
			Link d;
			bool ret;
			bool spec;
			Link li;
			Var varv = null;
			d = null;
			li = null;

			bool f;
			EntryEditor dlg = null;
			spec = nonstop;

			// A proc that has allocated sub-procs is used as the entry itself; otherwise the entry
			// name is looked up, and a null result forces the dialog.
			if (proc.alloc_procs.Count != 0)
				proc_entry = proc;
			else
				proc_entry = proc.search(entry);

			if (proc_entry == null) {
				spec = false;
			} else {
				inports.Clear();
				foreach (Var vv in proc_entry.inports) {
					varv = vv;
					d = new Link(varv.name, null);
					inports.Add(d);
					f = false;
					// Only the first inlink with the matching name is copied; later duplicates are
					// ignored.
					foreach (Link ll in inlinks) {
						li = ll;
						if (li.name == varv.name) {
							f = true;
							d.copy(li);
							d.specified = true;
							break;
						}
					}
					if (!f) {
						spec = false;
					}
				}
			}

			// Returns true only when the dialog was shown, so false means every inport was already
			// specified and nonstop was set.
			if (!spec) {
				dlg = new EntryEditor(proc, this, eiviron, list);
				dlg.ShowDialog();
				ret = true;
			}
			else {
				ret = false;
			}
			return (ret);
		}

		public bool set_inports(Proc proc_entry) {
			Link d, li;
			Var varv = null;
			d = null;
			if (proc_entry == null) {
				return false;
			}
			bool ret = true;
			inports.Clear();
			foreach (Var vv in proc_entry.inports) {
				varv = vv;
				d = new Link(varv.name, null);
				inports.Add(d);
				bool f = false;
				foreach (Link ll in inlinks) {
					li = ll;
					if (li.name == varv.name) {
						f = true;
						d.copy_prop(li);
						// Defaults apply after copying. A certain link with guaranteed_bits 0 gets
						// man.swidth; an uncertain link with error_ratio 0 or below gets 1.
						if (d.certain) {
							if (d.guaranteed_bits <= 0)
								d.guaranteed_bits = d.man.swidth;
						} else {
							if (d.error_ratio <= 0)
								d.error_ratio = 1;
						}
						d.specified = true;
						break;
					}
				}
				// An unmatched inport still stays in inports, unspecified, but makes the whole
				// call return false.
				if (!f) {
					ret = false;
				}
			}
			return (ret);
		}

		public void clear() {
			entry = "";
			proc_entry = null;
			inlinks.Clear();
			inports.Clear();
			nonstop = false;
		}
	}
}
