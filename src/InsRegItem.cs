/*
 * Bundles a module wire, a node and a module into one record; the parameterless constructor leaves
 * all three null.
 */
using System.Windows.Forms;

namespace BELVIFEN {
	public class InsRegItem {
		public ModWire mod_wire;
		public Node node;
		public Module module;
		public InsRegItem(ModWire mod_wire, Node node, Module module) {
			this.mod_wire = mod_wire;
			this.node = node;
			this.module = module;
		}
		public InsRegItem() {
			mod_wire = null;
			module = null;
		}
	}
}
