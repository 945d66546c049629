/*
 * Accumulates an OR of conditions on two sides: Add feeds flag_nodes and Sub feeds unflag_nodes.
 * Each condition is either one wire or the AND of two wires, and each wire may be inverted. Each
 * input is first classified from the wire alone: a null wire or one with width 0 and bias 0 counts
 * as zero, and one whose s_min..s_max range excludes 0 counts as nonzero. A term with an
 * always-false input is dropped. An always-true term sets ever or unflag_ever, which turns later
 * calls on that side into no-ops. Other terms are stored with ope naming the inputs that still
 * matter.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace BELVIFEN {
	public class FlagWire {
		public Wire wire;
		public bool flag;
		public FlagWire(Wire wire, bool flag) {
			this.wire = wire;
			this.flag = flag;
		}
	}
	public class FlagNode {
		public Wire wire1;
		public bool inv1;
		public Wire wire2;
		public bool inv2;
		public string ope;
		public FlagNode(Wire wire1, bool inv1, Wire wire2, bool inv2, string ope) {
			this.wire1 = wire1;
			this.inv1 = inv1;
			this.wire2 = wire2;
			this.inv2 = inv2;
			this.ope = ope;
		}
	}
	public class OrNodes {
		public List<FlagNode> flag_nodes;

		public List<FlagNode> unflag_nodes;
		/// <summary>
		/// ever means an always-true term was seen, so the OR is constant true. never stays true
		/// until any term has been accepted.
		/// </summary>
		public bool ever;
		public bool never;
		public bool unflag_ever;
		public bool unflag_never;
		public OrNodes() {
			ever = false;
			never = true;
			unflag_ever = false;
			unflag_never = true;
			flag_nodes = new List<FlagNode>();
			unflag_nodes = new List<FlagNode>();
		}
		public void Add(Wire wire1, bool inv1) {
			Add(new FlagNode(wire1, inv1, null, false, ""));
		}

		public void Add(Wire wire1) {
			Add(wire1, false);
		}
		public void Add(Wire wire1, bool inv1, Wire wire2, bool inv2) {
			Add(new FlagNode(wire1, inv1, wire2, inv2, "and"));
		}
		public void Add(Wire wire1, Wire wire2, bool inv2) {
			Add(wire1, false, wire2, inv2);
		}
		public void Add(Wire wire1, Wire wire2) {
			Add(wire1, false, wire2, false);
		}
		/// <summary>
		/// The Sub overloads mirror Add step for step, writing unflag_nodes, unflag_ever and
		/// unflag_never instead.
		/// </summary>
		public void Add(FlagNode d) {
			if (ever) {
				return;
			}
			bool inv1_ever;
			bool inv2_ever;
			bool con2;
			bool con1;
			// inv1_ever: input 1 is always false, being either a zero wire used uninverted or a
			// never-zero wire used inverted.
			if (!((d.wire1 != null && (d.wire1.width != 0 || d.wire1.bias != 0)) || d.inv1) || (d.wire1 != null && !(d.wire1.s_max >= 0 && d.wire1.s_min <= 0) && d.inv1)) {
				inv1_ever = true;
			} else {
				inv1_ever = false;
			}
			// con1: input 1 is always true, being either a zero wire used inverted or a never-zero
			// wire used uninverted. Example: an uninverted wire with nonzero width, s_min 1 and
			// s_max 5 gives con1 true.
			if (!((d.wire1 != null && (d.wire1.width != 0 || d.wire1.bias != 0)) || !d.inv1) || (d.wire1 != null && !(d.wire1.s_max >= 0 && d.wire1.s_min <= 0) && !d.inv1)) {
				con1 = true;
			} else {
				con1 = false;
			}
			if (!((d.wire2 != null && (d.wire2.width != 0 || d.wire2.bias != 0)) || d.inv2) || (d.wire2 != null && !(d.wire2.s_max >= 0 && d.wire2.s_min <= 0) && d.inv2)) {
				inv2_ever = true;
			} else {
				inv2_ever = false;
			}
			if (!((d.wire2 != null && (d.wire2.width != 0 || d.wire2.bias != 0)) || !d.inv2) || (d.wire2 != null && !(d.wire2.s_max >= 0 && d.wire2.s_min <= 0) && !d.inv2)) {
				con2 = true;
			} else {
				con2 = false;
			}
			// An empty ope marks the single-wire overloads; the two-wire overloads pass "and".
			// Stored nodes get ope rewritten to "in1", "in2" or "and".
			if (d.ope == "") {
				if (inv1_ever) {
					return;
				}
				if (con1) {
					ever = true;
					never = false;
				} else {
					d.ope = "in1";
					flag_nodes.Add(d);
					never = false;
				}
			} else {
				if (inv1_ever || inv2_ever) {
					return;
				}
				if (con1 && con2) {
					ever = true;
					never = false;
				} else if (con2) {
					d.ope = "in1";
					flag_nodes.Add(d);
					never = false;
				} else if (con1) {
					d.ope = "in2";
					flag_nodes.Add(d);
					never = false;
				} else {
					d.ope = "and";
					flag_nodes.Add(d);
					never = false;
				}
			}
		}

		public void Sub(Wire wire1, bool inv1) {
			Sub(new FlagNode(wire1, inv1, null, false, ""));
		}

		public void Sub(Wire wire1) {
			Sub(wire1, false);
		}
		public void Sub(Wire wire1, bool inv1, Wire wire2, bool inv2) {
			Sub(new FlagNode(wire1, inv1, wire2, inv2, "and"));
		}
		public void Sub(Wire wire1, Wire wire2, bool inv2) {
			Sub(wire1, false, wire2, inv2);
		}
		public void Sub(Wire wire1, Wire wire2) {
			Sub(wire1, false, wire2, false);
		}
		public void Sub(FlagNode d) {
			if (unflag_ever) {
				return;
			}
			bool inv1_ever;
			bool inv2_ever;
			bool con2;
			bool con1;
			if (!((d.wire1 != null && (d.wire1.width != 0 || d.wire1.bias != 0)) || d.inv1) || (d.wire1 != null && !(d.wire1.s_max >= 0 && d.wire1.s_min <= 0) && d.inv1)) {
				inv1_ever = true;
			} else {
				inv1_ever = false;
			}
			if (!((d.wire1 != null && (d.wire1.width != 0 || d.wire1.bias != 0)) || !d.inv1) || (d.wire1 != null && !(d.wire1.s_max >= 0 && d.wire1.s_min <= 0) && !d.inv1)) {
				con1 = true;
			} else {
				con1 = false;
			}
			if (!((d.wire2 != null && (d.wire2.width != 0 || d.wire2.bias != 0)) || d.inv2) || (d.wire2 != null && !(d.wire2.s_max >= 0 && d.wire2.s_min <= 0) && d.inv2)) {
				inv2_ever = true;
			} else {
				inv2_ever = false;
			}
			if (!((d.wire2 != null && (d.wire2.width != 0 || d.wire2.bias != 0)) || !d.inv2) || (d.wire2 != null && !(d.wire2.s_max >= 0 && d.wire2.s_min <= 0) && !d.inv2)) {
				con2 = true;
			} else {
				con2 = false;
			}
			if (d.ope == "") {
				if (inv1_ever) {
					return;
				}
				if (con1) {
					unflag_ever = true;
					unflag_never = false;
				} else {
					d.ope = "in1";
					unflag_nodes.Add(d);
					unflag_never = false;
				}
			} else {
				if (inv1_ever || inv2_ever) {
					return;
				}
				if (con1 && con2) {
					unflag_ever = true;
					unflag_never = false;
				} else if (con2) {
					d.ope = "in1";
					unflag_nodes.Add(d);
					unflag_never = false;
				} else if (con1) {
					d.ope = "in2";
					unflag_nodes.Add(d);
					unflag_never = false;
				} else {
					d.ope = "and";
					unflag_nodes.Add(d);
					unflag_never = false;
				}
			}
		}
		/// <summary>
		/// Only the Add side is reset; unflag_nodes, unflag_ever and unflag_never keep their
		/// values.
		/// </summary>
		public void Clear() {
			flag_nodes.Clear();
			ever = false;
			never = true;
		}
	}
}
