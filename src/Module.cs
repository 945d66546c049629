/*
 * Builds and checks one module of a circuit description: it holds port pairs, a list of assignment
 * nodes and child modules, and writes messages to a shared output list. Callers wrap wires or
 * constants into ModWire or FPWire operands with the mod_wire, mod_s_wire and fp_wire families,
 * and then emit nodes with let, fp_add, fp_sub or mod_node, which append to _nodes. Fixed-point
 * helpers align operands by their fp offsets before calling add or sub. Later, use_defined walks
 * ports, nodes and children to report wires that are defined twice or used without being defined.
 * The allocater methods render the module as an instantiation line.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;


namespace BELVIFEN
{
	public partial class Module
	{
		// reduction codes of ModWire.ope (0: none)
		public const int ope_and = Node.AND, ope_or = Node.OR, ope_ex_or = Node.XOR;

		private string _name;

		private int _id, _tmp_idx;

		private string _description;

		private List<WirePair> _inports;

		private List<WirePair> _outports;

		private List<Node> _nodes;

		private List<Module> _modules;

		private bool _users;

		private bool _sync;

		private bool _done;

		/// <summary>
		/// Message sink shared by the module: disp_code, printf, set_prop, mod_node warnings and
		/// the lc_chk and set_mod_values calls all write here.
		/// </summary>
		public IndentedList _list;

		/// <summary>
		/// Source of noise_bits, which mod_true uses when a wire is not certain.
		/// </summary>
		public Eiviron _eiviron;

		public Errors _errors;

		public int ln;

		/// <summary>
		/// Neither this constructor nor the next one sets _list, _eiviron or _errors, so those
		/// public fields must be assigned before any method that writes to _list or reads
		/// noise_bits. The name is "module_" followed by the unique id, for example "module_5".
		/// </summary>
		public Module(int ln)
		{
			this._id = Uty.unique_module_id();
			this._name = string.Format("module_{0}", this._id);
			this._tmp_idx = 0;
			this._description = "";
			this._inports = new List<WirePair>();
			this._outports = new List<WirePair>();
			this._nodes = new List<Node>();
			this._modules = new List<Module>();
			this.ln = ln;
		}

		/// <summary>
		/// Appends the unique id to the given name, so "adder" with id 5 becomes "adder_5", and two
		/// modules built from one name still get distinct names.
		/// </summary>
		public Module(string name, int ln)
		{
			this._id = Uty.unique_module_id();
			this._name = string.Format("{0}_{1}", name, this._id);
			this._tmp_idx = 0;
			this._description = "";
			this._inports = new List<WirePair>();
			this._outports = new List<WirePair>();
			this._nodes = new List<Node>();
			this._modules = new List<Module>();
			this.ln = ln;
		}

		/// <summary>
		/// When a parent is given, this module adds itself to the parent's modules list, which is
		/// how use_defined and the checks on child ports later find it.
		/// </summary>
		public Module(string name, Module parent, IndentedList list, Eiviron eiviron, Errors errors, int ln)
		{
			this._id = Uty.unique_module_id();
			this._name = string.Format("{0}_{1}", name, this._id);
			this._tmp_idx = 0;
			this._description = "";
			this._inports = new List<WirePair>();
			this._outports = new List<WirePair>();
			this._nodes = new List<Node>();
			this._modules = new List<Module>();
			this._list = list;
			this._eiviron = eiviron;
			this._errors = errors;
			if (parent != null)
			{
				parent.modules.Add(this);
			}
			this.ln = ln;
		}

		/// <summary>
		/// Renders "name name(.local(external), ...)" with the module name used twice, inports
		/// before outports, and a comma before every entry but the first. A missing local or
		/// external wire prints as the word null, so a port with no external wire gives ".a(null)".
		/// </summary>
		public string allocater()
		{
			string result = null;
			WirePair outPair = null;
			WirePair inPair = null;
			bool first;
			string outExternal;
			string outLocal;
			string inExternal;
			string inLocal = null;
			inExternal = null;
			outPair = null;
			outLocal = null;
			outExternal = null;
			result = string.Format("{0} {0}(", this.name);
			first = true;
			foreach (WirePair inport in this.inports)
			{
				inPair = inport;
				if (!first)
				{
					result = string.Concat(result, ", ");
				}
				first = false;
				inLocal = "null";
				if (inPair.local != null)
				{
					inLocal = inPair.local.name;
				}
				inExternal = "null";
				if (inPair.external != null)
				{
					inExternal = inPair.external.name;
				}
				result = string.Concat(result, string.Format(".{0}({1})", inLocal, inExternal));
			}
			foreach (WirePair outport in this.outports)
			{
				outPair = outport;
				if (!first)
				{
					result = string.Concat(result, ", ");
				}
				first = false;
				outLocal = "null";
				if (outPair.local != null)
				{
					outLocal = outPair.local.name;
				}
				outExternal = "null";
				if (outPair.external != null)
				{
					outExternal = outPair.external.name;
				}
				result = string.Concat(result, string.Format(".{0}({1})", outLocal, outExternal));
			}
			result = string.Concat(result, ")");
			return result;
		}

		/// <summary>
		/// Unlike the instance version, this skips an inport whose local wire exists but is not
		/// active. An inport with a null local is still printed, as ".null(...)". Outports are
		/// never filtered. The shared first flag still keeps the commas right when leading inports
		/// are skipped.
		/// </summary>
		public static string allocater(Module module)
		{
			string result = null;
			WirePair inPair = null;
			WirePair outPair = null;
			bool first;
			string outExternal;
			string outLocal;
			string inExternal;
			string inLocal = null;
			inExternal = null;
			outPair = null;
			outLocal = null;
			outExternal = null;
			result = string.Format("{0} {0}(", module.name);
			first = true;
			foreach (WirePair inport in module.inports)
			{
				inPair = inport;
				if (!(inPair.local != null) || inPair.local.active)
				{
					if (!first)
					{
						result = string.Concat(result, ", ");
					}
					first = false;
					inLocal = "null";
					if (inPair.local != null)
					{
						inLocal = inPair.local.name;
					}
					inExternal = "null";
					if (inPair.external != null)
					{
						inExternal = inPair.external.name;
					}
					result = string.Concat(result, string.Format(".{0}({1})", inLocal, inExternal));
				}
			}
			foreach (WirePair outport in module.outports)
			{
				outPair = outport;
				if (!first)
				{
					result = string.Concat(result, ", ");
				}
				first = false;
				outLocal = "null";
				if (outPair.local != null)
				{
					outLocal = outPair.local.name;
				}
				outExternal = "null";
				if (outPair.external != null)
				{
					outExternal = outPair.external.name;
				}
				result = string.Concat(result, string.Format(".{0}({1})", outLocal, outExternal));
			}
			result = string.Concat(result, ")");
			return result;
		}

		/// <summary>
		/// Inport locals, node left wires and child outport externals count as definitions. Outport
		/// locals, node right operands and child inport externals count as uses. Each second
		/// definition of a wire adds an error line. Then each used wire with nonzero width that was
		/// never defined adds an error. Messages from every child, checked recursively, are
		/// appended. The result stays null when nothing is found.
		/// </summary>
		public string use_defined()
		{
			string result;
			List<Wire> used;
			List<Wire> defined = null;
			used = null;
			Wire wire = null;
			ModWire modWire = null;
			Module module = null;
			result = null;
			defined = new List<Wire>();
			used = new List<Wire>();
			foreach (WirePair inport in this.inports)
			{
				wire = inport.local;
				if (defined.Contains(wire))
				{
					result = string.Concat(result, string.Format("*** error: wire({0}) defined more than once in module({1})\r\n", wire.name, this.name));
				}
				else
				{
					defined.Add(wire);
				}
			}
			foreach (WirePair outport in this.outports)
			{
				wire = outport.local;
				if (!used.Contains(wire))
				{
					used.Add(wire);
				}
			}
			// Nodes with no left wire, such as the comment nodes made by mod_rem, are skipped
			// before their operands are looked at.
			foreach (Node node in this.nodes)
			{
				wire = node.left_wire;
				if (wire == null)
				{
					continue;
				}
				if (defined.Contains(wire))
				{
					result = string.Concat(result, string.Format("*** error: wire({0}) defined more than once in module({1})\r\n", wire.name, this.name));
				}
				else
				{
					defined.Add(wire);
				}
				if (node.right_wires == null)
				{
					continue;
				}
				foreach (ModWire rightWire in node.right_wires)
				{
					modWire = rightWire;
					if (modWire.wire == null || used.Contains(modWire.wire))
					{
						continue;
					}
					used.Add(modWire.wire);
				}
			}
			foreach (Module child in this.modules)
			{
				module = child;
				foreach (WirePair childInport in module.inports)
				{
					wire = childInport.external;
					if (used.Contains(wire))
					{
						continue;
					}
					used.Add(wire);
				}
				foreach (WirePair childOutport in module.outports)
				{
					wire = childOutport.external;
					if (defined.Contains(wire))
					{
						result = string.Concat(result, string.Format("*** error: wire({0}) defined more than once in module({1})\r\n", wire.name, this.name));
					}
					else
					{
						defined.Add(wire);
					}
				}
			}
			foreach (Wire usedWire in used)
			{
				wire = usedWire;
				// Wires of width 0 are skipped here; in mod_wire a width-0 wire with no offsets
				// stands for its bias constant.
				if (wire == null || wire.width == 0)
				{
					continue;
				}
				if (defined.Contains(wire))
				{
					continue;
				}
				result = string.Concat(result, string.Format("*** error: wire({0}) used but not defined in module({1})\r\n", wire.name, this.name));
			}
			foreach (Module child in this.modules)
			{
				module = child;
				result = string.Concat(result, module.use_defined());
			}
			return result;
		}

		/// <summary>
		/// Shows the most recently added node, so it needs at least one node in _nodes.
		/// </summary>
		public void disp_code(string str)
		{
			this._list.Add(string.Format("{0}: {1}", str, this._nodes[this._nodes.Count - 1]));
		}

		public void disp_code()
		{
			this._list.Add(string.Format("{0}", this._nodes[this._nodes.Count - 1]));
		}

		public Errors errors
		{
			get
			{
				Errors _errors = this._errors;
				return _errors;
			}
			set
			{
				this._errors = value;
			}
		}

		/// <summary>
		/// Rebuilds an operand from an existing one. A wire operand keeps its left offset (lg_left
		/// - st_left) and has ex_adj added to its right offset, so lg_right 4, st_right 1 and
		/// ex_adj 2 give d_right 5. A constant operand instead has its value passed through
		/// Uty.ex_val with ex_adj and keeps its certain flag.
		/// </summary>
		public ModWire mod_wire(ModWire mod_org, int ex_adj)
		{
			ModWire modWire;
			if (mod_org == null)
			{
				modWire = null;
			}
			else if (mod_org.wire != null)
			{
				modWire = this.mod_wire(mod_org.wire, mod_org.lg_left - mod_org.st_left, mod_org.lg_right - mod_org.st_right + ex_adj);
			}
			else
			{
				modWire = this.mod_wire(Uty.ex_val(mod_org.value, ex_adj, this), mod_org.certain);
			}
			return modWire;
		}

		/// <summary>
		/// A constant FPWire becomes a constant operand that is marked certain only when its fp is
		/// nonzero. A wire FPWire uses its fp as the right offset. The operand is checked with
		/// lc_chk and then negated when fw.neg is set.
		/// </summary>
		public ModWire mod_wire(FPWire fw)
		{
			ModWire modWire = null;
			ModWire source;
			int certainFlag;
			if (fw.wire == null)
			{
				if (fw.fp != 0)
				{
					certainFlag = 1;
				}
				else
				{
					certainFlag = 0;
				}
				source = this.mod_wire(fw.value, certainFlag != 0);
			}
			else
			{
				source = this.mod_wire(fw.wire, fw.fp);
			}
			modWire = source;
			modWire.lc_chk(this._list, "mod_wire(fw)");
			if (fw.neg)
			{
				modWire.invert_neg();
			}
			return modWire;
		}

		public ModWire mod_wire(Wire wire)
		{
			ModWire modWire = this.mod_wire(wire, 0, 0);
			return modWire;
		}

		public ModWire mod_wire(Wire wire, int d_right)
		{
			ModWire modWire;
			if (wire == null)
			{
				modWire = null;
			}
			else
			{
				modWire = this.mod_wire(wire, 0, d_right);
			}
			return modWire;
		}

		/// <summary>
		/// Three cases: a width-0 wire with no offsets becomes a constant operand holding its bias;
		/// a wire with offsets and a nonzero bias is first passed through simple(); any other wire
		/// is wrapped as it is.
		/// </summary>
		public ModWire mod_wire(Wire wire, int d_left, int d_right)
		{
			ModWire modWire;
			if (wire == null)
			{
				modWire = null;
			}
			else if (d_left == 0 && d_right == 0 && wire.width == 0)
			{
				modWire = this.mod_wire(wire.bias, wire.certain);
			}
			else if (d_left != 0 || d_right != 0)
			{
				modWire = (wire.bias != 0 ? new ModWire(this.simple(wire), d_left, d_right, this) : new ModWire(wire, d_left, d_right, this));
			}
			else
			{
				modWire = new ModWire(wire, d_left, d_right, this);
			}
			return modWire;
		}

		public ModWire mod_wire(long const_val)
		{
			ModWire modWire = this.mod_wire(const_val, true);
			return modWire;
		}

		public ModWire mod_wire(long const_val, bool certain)
		{
			ModWire modWire = new ModWire(const_val, certain, this);
			return modWire;
		}

		public FPWire fp_wire(long value)
		{
			FPWire fPWire = this.fp_wire(value, false);
			return fPWire;
		}

		public FPWire fp_wire(long value, bool neg)
		{
			FPWire fPWire = new FPWire(value, neg);
			return fPWire;
		}

		public FPWire fp_wire(Wire wire)
		{
			FPWire fPWire = this.fp_wire(wire, 0, false);
			return fPWire;
		}

		public FPWire fp_wire(Wire wire, int fp)
		{
			FPWire fPWire = this.fp_wire(wire, fp, false);
			return fPWire;
		}

		public FPWire fp_wire(Wire wire, int fp, bool neg)
		{
			FPWire fPWire = new FPWire(wire, fp, neg);
			return fPWire;
		}

		/// <summary>
		/// Returns a new FPWire and leaves fw unchanged. For a wire the fp is moved by adj, so fp 3
		/// and adj -1 give fp 2. For a constant the value goes through Uty.ex_val with adj and the
		/// neg flag is kept.
		/// </summary>
		public FPWire fp_wire(FPWire fw, int adj)
		{
			FPWire fPWire = null;
			FPWire result;
			if (fw.wire != null)
			{
				fPWire = this.fp_wire(fw.wire, fw.fp, fw.neg);
				fPWire.fp = fPWire.fp + adj;
				result = fPWire;
			}
			else
			{
				result = this.fp_wire(Uty.ex_val(fw.value, adj, this), fw.neg);
			}
			return result;
		}

		public ModWire mod_s_wire(Wire wire)
		{
			ModWire modWire = this.mod_s_wire(wire, 0, 0);
			return modWire;
		}

		public ModWire mod_s_wire(Wire wire, int d_right)
		{
			ModWire modWire = this.mod_s_wire(wire, 0, d_right);
			return modWire;
		}

		/// <summary>
		/// Unlike mod_wire, this always passes the wire through simple() before applying the
		/// offsets, even when there are no offsets.
		/// </summary>
		public ModWire mod_s_wire(Wire wire, int d_left, int d_right)
		{
			ModWire modWire;
			ModWire simpleMod;
			Wire simpleWire = null;
			simpleMod = null;
			modWire = null;
			if (wire == null)
			{
				modWire = null;
			}
			else
			{
				simpleWire = this.simple(wire);
				simpleMod = this.mod_wire(simpleWire, d_left, d_right);
				modWire = simpleMod;
			}
			return modWire;
		}

		public ModWire mod_s_wire(long const_val)
		{
			ModWire modWire = this.mod_s_wire(const_val, true);
			return modWire;
		}

		/// <summary>
		/// Stores the constant in a temporary wire with the given certainty and min and max of 0,
		/// then wraps the simple() form of that wire. The result is a wire operand, not a constant
		/// operand.
		/// </summary>
		public ModWire mod_s_wire(long const_val, bool certain)
		{
			ModWire modWire;
			Wire simpleWire;
			Wire constWire = null;
			simpleWire = null;
			modWire = null;
			constWire = this.tmp_wire(certain, 0, 0, const_val);
			simpleWire = this.simple(constWire);
			modWire = this.mod_wire(simpleWire);
			return modWire;
		}

		/// <summary>
		/// The result is chosen from the signed range. s_min &gt;= 0 gives constant 0. A range that
		/// crosses zero, such as -4..9, gives the top bit of the simple() wire, marked unsigned. A
		/// range that is wholly negative gives constant 1. A null wire gives a certain 0.
		/// </summary>
		public ModWire mod_sgn(Wire wire)
		{
			ModWire modWire;
			ModWire signBit = null;
			if (wire == null || wire.s_min >= 0)
			{
				modWire = this.mod_wire(0, (wire != null ? wire.certain : true));
			}
			else if (wire.s_max >= 0)
			{
				signBit = this.mod_bit(this.simple(wire), this.simple(wire).width - 1);
				signBit.set_unsigned();
				modWire = signBit;
			}
			else
			{
				modWire = this.mod_wire(1, wire.certain);
			}
			return modWire;
		}

		/// <summary>
		/// Same three cases as mod_sgn(Wire), with the result scaled by ex_right: the negative case
		/// gives the constant Uty.exp2(ex_right) instead of 1, and the sign bit operand gets
		/// ex_right applied before it is marked unsigned.
		/// </summary>
		public ModWire mod_sgn(Wire wire, int ex_right)
		{
			ModWire modWire = null;
			ModWire result;
			if (wire == null || wire.s_min >= 0)
			{
				result = this.mod_wire(0, (wire != null ? wire.certain : true));
			}
			else if (wire.s_max >= 0)
			{
				modWire = this.mod_bit(this.simple(wire), this.simple(wire).width - 1);
				modWire.ex_right(ex_right);
				modWire.set_unsigned();
				result = modWire;
			}
			else
			{
				result = this.mod_wire(Uty.exp2(ex_right), wire.certain);
			}
			return result;
		}

		public ModWire dup(ModWire mw)
		{
			ModWire modWire = ModWire.dup(mw);
			return modWire;
		}

		public void printf(string fmt, int i1, int i2, int i3)
		{
			this._list.Add(string.Format(fmt, i1, i2, i3));
		}

		/// <summary>
		/// Builds a reduction-OR of the simple() form of the wire over the given offsets. A null
		/// wire gives null.
		/// </summary>
		public ModWire mod_true(Wire m_in, int st_left, int st_right)
		{
			ModWire modWire = null;
			ModWire result;
			if (m_in == null)
			{
				result = null;
			}
			else
			{
				modWire = this.mod_wire(this.simple(m_in), st_left, st_right);
				modWire.set_redor();
				result = modWire;
			}
			return result;
		}

		/// <summary>
		/// Tests the wire against a threshold of Uty.exp2(noise_bits) - 1, where noise_bits counts
		/// as 0 for a certain wire. With a threshold of 7, a range of 10..20 is wholly outside it
		/// and gives constant 1; a range of -3..20 crosses it and gives a reduction-OR built with a
		/// right offset of -noise_bits; a range of -5..5 stays inside it and gives null.
		/// </summary>
		public ModWire mod_true(Wire wire)
		{
			ModWire modWire;
			if (wire == null)
			{
				modWire = null;
			}
			else
			{
				int noiseBits;
				if (wire.certain)
				{
					noiseBits = 0;
				}
				else
				{
					noiseBits = this._eiviron.noise_bits;
				}
				int shift = noiseBits;
				long threshold = Uty.exp2(shift) - 1;
				long negThreshold = -threshold;
				if (wire.s_min > threshold || wire.s_max < negThreshold)
				{
					modWire = this.mod_wire(1, true);
				}
				else if (wire.s_min < negThreshold || wire.s_max > threshold)
				{
					ModWire redor = new ModWire(this.simple(wire), 0, -shift, this);
					redor.set_redor();
					redor.set_wire_values();
					modWire = redor;
				}
				else
				{
					modWire = null;
				}
			}
			return modWire;
		}

		/// <summary>
		/// Selects one bit of the simple() form as a flag range. For width 8, bit 7 gives offsets
		/// (0, -7) and bit 0 gives (-7, 0). A negative bit, or one larger than the width, yields a
		/// false temporary flag instead.
		/// </summary>
		public ModWire mod_bit(Wire wire, int bit)
		{
			ModWire modWire = null;
			ModWire result;
			if (bit < 0 || bit > this.simple(wire).width)
			{
				result = this.mod_wire(this.tmp_flag(false), 0, 0);
			}
			else
			{
				modWire = this.mod_wire(this.simple(wire), bit + 1 - this.simple(wire).width, -bit);
				modWire.set_flag_range();
				result = modWire;
			}
			return result;
		}

		public ModWire mod_wire_bit(Wire wire, int bit)
		{
			ModWire modWire = new ModWire(wire, bit, this);
			return modWire;
		}

		/// <summary>
		/// Gives the parts an FPWire over the alternate parts' wire when there is one, or over a
		/// fresh temporary wire otherwise. The fp is 0 either way.
		/// </summary>
		public void mod_parts(Parts parts)
		{
			if (parts.alt_parts != null)
			{
				parts.fp_wire = this.fp_wire(parts.alt_parts.fp_wire.wire);
			}
			else
			{
				parts.fp_wire = this.fp_wire(this.tmp_wire());
			}
		}

		/// <summary>
		/// With two wire operands the result takes the smaller fp, and each operand is shifted
		/// right by its own fp minus that value. For fp 2 and 5, left.fp is 2 and the offsets are 0
		/// and 3. A constant operand leaves the result at the other operand's fp, and two constants
		/// give fp 0. When gem is false only left.fp is set and no add is emitted.
		/// </summary>
		public void fp_add(FPWire left, FPWire right1, FPWire right2, bool gem)
		{
			if (right1.wire != null && right2.wire != null)
			{
				int minFp;
				if (right1.fp < right2.fp)
				{
					minFp = right1.fp;
				}
				else
				{
					minFp = right2.fp;
				}
				left.fp = minFp;
				if (gem)
				{
					this.add(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.wire, right2.fp - left.fp));
				}
			}
			else if (right1.wire == null && right2.wire != null)
			{
				left.fp = right2.fp;
				if (gem)
				{
					this.add(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.wire, right2.fp - left.fp));
				}
			}
			else if (right1.wire != null && right2.wire == null)
			{
				left.fp = right1.fp;
				if (gem)
				{
					this.add(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.value, right2.certain));
				}
			}
			else if (right1.wire == null && right2.wire == null)
			{
				left.fp = 0;
				if (gem)
				{
					this.add(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.value, right2.certain));
				}
			}
		}

		/// <summary>
		/// Aligns operands like the gem version, but always emits the add. In the two-wire case
		/// each operand is rebuilt as an FPWire, copy_negnot copies its flags from the source, and
		/// it is converted with mod_wire(FPWire), so a set neg flag negates it.
		/// </summary>
		public void fp_add(FPWire left, FPWire right1, FPWire right2)
		{
			FPWire alignedRight2;
			FPWire alignedRight1 = null;
			alignedRight2 = null;
			int minFp;
			ModWire modRight2;
			ModWire modRight1 = null;
			modRight2 = null;
			if (right1.wire != null && right2.wire != null)
			{
				if (right1.fp < right2.fp)
				{
					minFp = right1.fp;
				}
				else
				{
					minFp = right2.fp;
				}
				left.fp = minFp;
				alignedRight1 = this.fp_wire(right1.wire, right1.fp - left.fp);
				alignedRight1.copy_negnot(right1);
				alignedRight2 = this.fp_wire(right2.wire, right2.fp - left.fp);
				alignedRight2.copy_negnot(right2);
				modRight1 = this.mod_wire(alignedRight1);
				modRight2 = this.mod_wire(alignedRight2);
				this.add(left.wire, modRight1, modRight2);
			}
			else if (right1.wire == null && right2.wire != null)
			{
				left.fp = right2.fp;
				this.add(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.wire, right2.fp - left.fp));
			}
			else if (right1.wire != null && right2.wire == null)
			{
				left.fp = right1.fp;
				this.add(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.value, right2.certain));
			}
			else if (right1.wire == null && right2.wire == null)
			{
				left.fp = 0;
				this.add(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.value, right2.certain));
			}
		}

		/// <summary>
		/// Creates a new wire with the given name at fp 0, then lets fp_add set the real fp and
		/// emit the add.
		/// </summary>
		public FPWire fp_add(string name, FPWire right1, FPWire right2)
		{
			FPWire sum = null;
			sum = this.fp_wire(this.new_wire(name), 0, false);
			this.fp_add(sum, right1, right2);
			FPWire result = sum;
			return result;
		}

		
		/// <summary>
		/// Same fp alignment as fp_add with gem, but emits sub, so right2 is taken from right1.
		/// When gem is false only left.fp is updated.
		/// </summary>
		public void fp_sub(FPWire left, FPWire right1, FPWire right2, bool gem)
		{
			if (right1.wire != null && right2.wire != null)
			{
				int minFp;
				if (right1.fp < right2.fp)
				{
					minFp = right1.fp;
				}
				else
				{
					minFp = right2.fp;
				}
				left.fp = minFp;
				if (gem)
				{
					this.sub(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.wire, right2.fp - left.fp));
				}
			}
			else if (right1.wire == null && right2.wire != null)
			{
				left.fp = right2.fp;
				if (gem)
				{
					this.sub(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.wire, right2.fp - left.fp));
				}
			}
			else if (right1.wire != null && right2.wire == null)
			{
				left.fp = right1.fp;
				if (gem)
				{
					this.sub(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.value, right2.certain));
				}
			}
			else if (right1.wire == null && right2.wire == null)
			{
				left.fp = 0;
				if (gem)
				{
					this.sub(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.value, right2.certain));
				}
			}
		}

		/// <summary>
		/// Always emits the subtraction after choosing left.fp the same way as fp_add: the smaller
		/// fp of two wires, the wire's fp when one side is a constant, or 0 for two constants.
		/// </summary>
		public void fp_sub(FPWire left, FPWire right1, FPWire right2)
		{
			if (right1.wire != null && right2.wire != null)
			{
				int minFp;
				if (right1.fp < right2.fp)
				{
					minFp = right1.fp;
				}
				else
				{
					minFp = right2.fp;
				}
				left.fp = minFp;
				this.sub(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.wire, right2.fp - left.fp));
			}
			else if (right1.wire == null && right2.wire != null)
			{
				left.fp = right2.fp;
				this.sub(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.wire, right2.fp - left.fp));
			}
			else if (right1.wire != null && right2.wire == null)
			{
				left.fp = right1.fp;
				this.sub(left.wire, this.mod_wire(right1.wire, right1.fp - left.fp), this.mod_wire(right2.value, right2.certain));
			}
			else if (right1.wire == null && right2.wire == null)
			{
				left.fp = 0;
				this.sub(left.wire, this.mod_wire(right1.value, right1.certain), this.mod_wire(right2.value, right2.certain));
			}
		}

		public FPWire fp_sub(string name, FPWire right1, FPWire right2)
		{
			FPWire difference = null;
			difference = this.fp_wire(this.new_wire(name));
			this.fp_sub(difference, right1, right2);
			FPWire result = difference;
			return result;
		}

		/// <summary>
		/// Appends a comment-only node with no left wire, no operation code and no operands.
		/// use_defined skips such nodes.
		/// </summary>
		public void mod_rem(string rem)
		{
			Node node = null;
			node = new Node(null, 0, null);
			node.rem = rem;
			this.nodes.Add(node);
		}

		/// <summary>
		/// Each mod_node overload builds a node, tags msg with the module name and operand count,
		/// appends it to nodes, and points every operand back at the node. link_counter counts how
		/// many nodes an operand has been given to, and a warning goes to _list from the second
		/// time on. This is why the let methods pass dup copies. A null operand is not allowed.
		/// </summary>
		public void mod_node(int ope, Wire left, ModWire mw1, ModWire mw2, ModWire mw3)
		{
			List<ModWire> modWires = null;
			int counter;
			Node node = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			modWires.Add(mw2);
			modWires.Add(mw3);
			node = new Node(left, ope, modWires);
			node.msg = string.Format("\t// {0} (3)", this.name);
			this.nodes.Add(node);
			foreach (ModWire modWire in modWires)
			{
				modWire.node = node;
				counter = modWire.link_counter;
				int previous = counter;
				counter = counter + 1;
				modWire.link_counter = counter;
				if (previous == 0)
				{
					continue;
				}
				this._list.Add(string.Format("*** warning: right_wire({0}) used more than once in module({1})", modWire.fstr(this._list), this.name));
			}
		}

		public void mod_node(int ope, Wire left, ModWire mw1, ModWire mw2, string msg)
		{
			List<ModWire> modWires = null;
			int counter;
			Node node = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			modWires.Add(mw2);
			node = new Node(left, ope, modWires);
			node.msg = string.Format("\t// {0} (2)[{1}]", this.name, msg);
			this.nodes.Add(node);
			foreach (ModWire modWire in modWires)
			{
				modWire.node = node;
				counter = modWire.link_counter;
				int previous = counter;
				counter = counter + 1;
				modWire.link_counter = counter;
				if (previous == 0)
				{
					continue;
				}
				this._list.Add(string.Format("*** warning: right_wire({0}) used more than once in module({1})", modWire.fstr(this._list), this.name));
			}
		}

		public void mod_node(int ope, Wire left, ModWire mw1, ModWire mw2)
		{
			List<ModWire> modWires = null;
			int counter;
			Node node = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			modWires.Add(mw2);
			node = new Node(left, ope, modWires);
			node.msg = string.Format("\t// {0} (2)", this.name);
			this.nodes.Add(node);
			foreach (ModWire modWire in modWires)
			{
				modWire.node = node;
				counter = modWire.link_counter;
				int previous = counter;
				counter = counter + 1;
				modWire.link_counter = counter;
				if (previous == 0)
				{
					continue;
				}
				this._list.Add(string.Format("*** warning: right_wire({0}) used more than once in module({1})", modWire.fstr(this._list), this.name));
			}
		}

		public void mod_node(int ope, Wire left, ModWire mw1)
		{
			int counter;
			Node node;
			List<ModWire> modWires = null;
			node = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			node = new Node(left, ope, modWires);
			node.msg = string.Format("\t// {0} (1)", this.name);
			this.nodes.Add(node);
			foreach (ModWire modWire in modWires)
			{
				modWire.node = node;
				counter = modWire.link_counter;
				int previous = counter;
				counter = counter + 1;
				modWire.link_counter = counter;
				if (previous == 0)
				{
					continue;
				}
				this._list.Add(string.Format("*** warning: right_wire({0}) used more than once in module({1})", modWire.fstr(this._list), this.name));
			}
		}

		public List<ModWire> mod_wires(ModWire mw1)
		{
			List<ModWire> modWires = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			List<ModWire> result = modWires;
			return result;
		}

		public List<ModWire> mod_wires(ModWire mw1, ModWire mw2)
		{
			List<ModWire> modWires = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			modWires.Add(mw2);
			List<ModWire> result = modWires;
			return result;
		}

		public List<ModWire> mod_wires(ModWire mw1, ModWire mw2, ModWire mw3)
		{
			List<ModWire> modWires = null;
			modWires = new List<ModWire>();
			modWires.Add(mw1);
			modWires.Add(mw2);
			modWires.Add(mw3);
			List<ModWire> result = modWires;
			return result;
		}

		/// <summary>
		/// For a null wire nothing is set, and an error line with the range, bias and "ctn" or
		/// "unc" is written to _list instead.
		/// </summary>
		public void set_prop(Wire wire, bool certain, long minimum, long maximum, long bias)
		{
			if (wire != null)
			{
				wire.set_prop(certain, minimum, maximum, bias);
			}
			else
			{
				object[] args = new object[4];
				args[0] = minimum;
				args[1] = maximum;
				args[2] = bias;
				args[3] = (certain ? "ctn" : "unc");
				this._list.Add(string.Format("*** error(set_prop): wire is null. ({0}~{1}+{2}, {3})", args));
			}
		}

		/// <summary>
		/// The mantissa is always copied. The exp, of, uf and nan parts are created on left only
		/// when right has them, and are named after left with suffixes such as "_exp", each filled
		/// by its own LET node.
		/// </summary>
		public void let(Link left, Link right)
		{
			this.let(left.man, this.mod_wire(right.man));
			if (right.exp != null)
			{
				left.exp = new Wire(string.Concat(left.name, "_exp"), this);
				this.let(left.exp, this.mod_wire(right.exp));
			}
			if (right.of != null)
			{
				left.of = new Wire(string.Concat(left.name, "_of"), this);
				this.let(left.of, this.mod_wire(right.of));
			}
			if (right.uf != null)
			{
				left.uf = new Wire(string.Concat(left.name, "_uf"), this);
				this.let(left.uf, this.mod_wire(right.uf));
			}
			if (right.nan != null)
			{
				left.nan = new Wire(string.Concat(left.name, "_nan"), this);
				this.let(left.nan, this.mod_wire(right.nan));
			}
		}

		/// <summary>
		/// A null left becomes a fresh wire with an empty name. A null operand makes left a
		/// constant 0 with the given certainty and emits no node. Otherwise a copy of the operand
		/// is optionally negated, its range and bias go into left with the caller's certainty, and
		/// a LET node is emitted. If left is certain, guaranteed_bits is the source wire's value
		/// minus (lg_right - st_right): 10 with lg_right 3 and st_right 1 gives 8.
		/// </summary>
		public void let(Wire left, ModWire mw, bool neg, bool certain)
		{
			ModWire modWire = null;
			if (left == null)
			{
				left = this.new_wire("");
			}
			if (mw == null)
			{
				left.set_prop(certain, 0, 0, 0);
			}
			else
			{
				modWire = this.dup(mw);
				if (neg)
				{
					modWire.invert_neg();
				}
				modWire.set_mod_values(this._list);
				left.set_prop(certain, modWire.minimum, modWire.maximum, modWire.bias);
				if (left.certain && mw.wire != null)
				{
					left.guaranteed_bits = mw.wire.guaranteed_bits - mw.lg_right + mw.st_right;
				}
				this.mod_node(Node.LET, left, modWire);
			}
		}

		/// <summary>
		/// Returns the operand's own wire, with no new node, when it is an unmodified wire operand
		/// that needs no negation and whose certainty matches. Otherwise it creates a named wire
		/// from a negated or plain copy and emits a LET node. A null operand gives null.
		/// </summary>
		public Wire let(string name, ModWire mw, bool neg, bool certain)
		{
			ModWire modWire = null;
			Wire wire = null;
			Wire result;
			if (mw == null)
			{
				result = null;
			}
			else if (mw.wire == null || mw.modified || neg || mw.certain != certain)
			{
				modWire = this.dup(mw);
				if (neg)
				{
					modWire.invert_neg();
				}
				modWire.set_mod_values(this._list);
				wire = this.new_wire(name, certain, modWire.minimum, modWire.maximum, modWire.bias);
				if (mw.wire != null && mw.wire.certain)
				{
					wire.guaranteed_bits = mw.wire.guaranteed_bits - mw.lg_right + mw.st_right;
				}
				this.mod_node(Node.LET, wire, modWire);
				result = wire;
			}
			else
			{
				result = mw.wire;
			}
			return result;
		}

		public void let(Wire left, ModWire right1)
		{
			this.let(left, right1, false);
		}

		/// <summary>
		/// A null left becomes a temporary wire. A null operand makes left a certain 0. A constant
		/// operand only sets left's bias, negated when neg1 is set, and emits no node. A wire
		/// operand is copied, checked with lc_chk and negated when neg1 is set, then its range goes
		/// into left. Here certainty comes from the copy, not from a parameter.
		/// </summary>
		public void let(Wire left, ModWire right1, bool neg1)
		{
			ModWire modWire = null;
			if (left == null)
			{
				left = this.tmp_wire();
			}
			if (right1 == null)
			{
				left.set_prop(true, 0, 0, 0);
			}
			else if (right1.wire == null)
			{
				long value;
				if (neg1)
				{
					value = -right1.value;
				}
				else
				{
					value = right1.value;
				}
				left.set_prop(right1.certain, 0, 0, value);
			}
			else
			{
				modWire = this.dup(right1);
				if (neg1)
				{
					modWire.lc_chk(this._list, "let 2");
					modWire.invert_neg();
				}
				modWire.set_mod_values(this._list);
				left.set_prop(modWire.certain, modWire.minimum, modWire.maximum, modWire.bias);
				if (left.certain)
				{
					left.guaranteed_bits = right1.wire.guaranteed_bits - right1.lg_right + right1.st_right;
				}
				this.mod_node(Node.LET, left, modWire);
			}
		}

		public Wire let(string name, ModWire right1)
		{
			Wire wire = this.let(name, right1, false);
			return wire;
		}

		/// <summary>
		/// Works like let(Wire, ModWire, bool) but returns a new wire with the given name. A
		/// constant operand becomes a wire that holds only the bias, possibly negated, and has no
		/// LET node. The new wire takes the operand's own certainty.
		/// </summary>
		public Wire let(string name, ModWire right1, bool neg1)
		{
			ModWire modWire = null;
			Wire wire = null;
			Wire result;
			if (right1 == null)
			{
				result = null;
			}
			else if (right1.wire == null)
			{
				long value;
				if (neg1)
				{
					value = -right1.value;
				}
				else
				{
					value = right1.value;
				}
				result = this.new_wire(name, right1.certain, 0, 0, value);
			}
			else
			{
				modWire = this.dup(right1);
				if (neg1)
				{
					modWire.lc_chk(this._list, "let 1");
					modWire.invert_neg();
				}
				modWire.set_mod_values(this._list);
				wire = this.new_wire(name, right1.certain, modWire.minimum, modWire.maximum, modWire.bias);
				if (wire.certain)
				{
					wire.guaranteed_bits = right1.wire.guaranteed_bits - right1.lg_right + right1.st_right;
				}
				this.mod_node(Node.LET, wire, modWire);
				result = wire;
			}
			return result;
		}

		/// <summary>
		/// Assigns the negation of the operand. For a constant this means left's bias is set to
		/// minus the value.
		/// </summary>
		public void let_neg(Wire left, ModWire right1)
		{
			this.let(left, right1, true);
		}
	}
}
