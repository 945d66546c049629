/*
 * Searches for a short chain of shift-and-add steps that builds a given constant, starting from 1.
 * Each Parts node caches a value computed from two earlier nodes as cur ± (curs << s_cnt), and a
 * PartsBox holds one chain with the root 1 at index 0. generate strips trailing zero bits, cuts
 * the constant into chunks and calls calc for each one. calc tries chains of growing length,
 * stepping through operand choices with Parts.next and finishing the last node with fix_last.
 * remove_dup then links nodes of equal value across chunks through alt_parts so they report one
 * wire.
 */
using System.Collections.Generic;

namespace BELVIFEN
{
	/// <summary>
	/// One node of a chain. A node with no _prev_parts is the root and stands for 1. Any other node
	/// combines _cur_parts with _curs_parts shifted left by _s_cnt: it adds them, or takes the
	/// absolute difference when _use_diff is set. The result is cached in _value while _valid is
	/// true.
	/// </summary>
	public class Parts
	{
		public long   _value;
		public bool   _valid;
		public Parts  _first_parts;
		public Parts  _prev_parts;
		public Parts  _cur_parts;
		public Parts  _curs_parts;
		public Parts  _next_parts;
		public bool   _use_diff;
		public int    _s_cnt;

		public Wire   _wire;
		public Parts  _alt_parts;
		public int    _pre_shift;
		public FPWire _fp_wire;

		/// <summary>
		/// Copies every field but _fp_wire, reading parts.value so a stale source is evaluated
		/// first; the node references still point into the source chain until PartsBox.copy remaps
		/// them.
		/// </summary>
		public Parts(Parts parts)
		{
			_value       = (parts.value);
			_valid       = (parts.valid);
			_first_parts = (parts.first_parts);
			_prev_parts  = (parts.prev_parts);
			_cur_parts   = (parts.cur_parts);
			_curs_parts  = (parts.curs_parts);
			_next_parts  = (parts.next_parts);
			_use_diff    = (parts.use_diff);
			_s_cnt       = (parts.s_cnt);
			_wire        = parts._wire;
			_pre_shift   = parts._pre_shift;
			_alt_parts   = parts._alt_parts;
		}

		/// <summary>
		/// Creates an unevaluated node whose operands both start at first_parts, with a shift of 1
		/// in add mode. With the root 1 as first_parts, its first eval gives 1 + (1 &lt;&lt; 1) =
		/// 3.
		/// </summary>
		public Parts(Parts first_parts, Parts prev_parts)
		{
			_value       = (-1);
			_valid       = (false);
			_first_parts = (first_parts);
			_prev_parts  = (prev_parts);
			_cur_parts   = (first_parts);
			_curs_parts  = (first_parts);
			_next_parts  = (null);
			_use_diff    = (false);
			_s_cnt       = (1);

			_alt_parts    = (null);
		}

		/// <summary>
		/// Root node: valid with value 1. Having no _prev_parts is what eval, next and ToString
		/// test to recognise it.
		/// </summary>
		public Parts()
		{
			_value       = (1);
			_valid       = (true);
			_prev_parts  = (null);
			_next_parts  = (null);
		}

		/// <summary>
		/// Steps this node to its next operand combination, like one odometer digit whose carry
		/// goes to the previous node. The shift grows first. Once the value leaves the open range
		/// (minimum, maximum), the shift resets to 1 and add mode flips to subtract. The next
		/// out-of-range value flips it back to add while cur_parts moves one node further along
		/// next_parts, up to prev_parts. When cur_parts is exhausted it restarts at first_parts and
		/// curs_parts advances; when both are exhausted the carry goes to prev_parts.next. False
		/// comes back only when the carry reaches the root.
		/// </summary>
		public bool next(long minimum, long maximum)
		{
			bool n;
			if (prev_parts == null) {
				return false;
			}

			long val;
			// The post-increment goes through the setter, which clears the cache, so the eval
			// below recomputes with the larger shift.
			int i = s_cnt++;
			val = eval();
			// Example with cur and curs both 1 and maximum 15: from shift 1, successive calls give
			// shifts 2 and 3 (values 5 and 9). Shift 4 gives 17, which is outside the range, so
			// the node resets to shift 1 in subtract mode, value 2 − 1 = 1.
			if (val > minimum && val < maximum) {
				n = true;
			} else {
				s_cnt = 1;
				// Reaching subtract from add counts as a step by itself; going back to add falls
				// through to advancing an operand.
				use_diff = _use_diff == false;
				if (use_diff) {
					n = true;
				} else if (this._cur_parts != this._prev_parts) {
					this.cur_parts = this.cur_parts.next_parts;
					n = true;
				} else {
					this.cur_parts = this.first_parts;
					if (this.curs_parts != this.prev_parts) {
						this.curs_parts = this.curs_parts.next_parts;
						n = true;
					} else {
						this.curs_parts = this.first_parts;
						n = prev_parts.next(minimum, maximum);
					}
				}
			}
			return n;
		}

		/// <summary>
		/// Recomputes from the operands' value properties, which evaluate them first if their
		/// caches are stale. The -1 and -2 results mark a missing operand, not a real value.
		/// Example with cur 5, curs 3 and s_cnt 1: curs becomes 6, so subtract mode gives 6 − 5 = 1
		/// and add mode gives 11.
		/// </summary>
		public long eval()
		{
			if (_valid) {
				return _value;
			} else if (_prev_parts == null) {
				return 1;
			} else if (_cur_parts == null) {
				return -1;
			} else if (_curs_parts == null) {
				return -2;
			} else {
				long cur  = _cur_parts.value;
				long curs = _curs_parts.value << _s_cnt;
				if (_use_diff) {
					_value = curs >= cur ? curs - cur : cur - curs;
				} else {
					_value =  cur + curs;
				}
				_valid = true;
				return _value;
			}
		}

		/// <summary>
		/// Recomputes the node from its operands and prints the expression. When the recomputed
		/// number differs from the cached value, an error marker carrying it is appended. In
		/// subtract mode the larger side is printed first, matching the absolute difference in
		/// eval.
		/// </summary>
		public override string ToString()
		{
			string str;
			if (this == null) {
				str = "nullptr";
            } else if (this._prev_parts == null) {
                str = string.Format(@"1, pre_shift = {0}", _pre_shift);
            } else {
				string    s_oper = _use_diff ? "-" : "+";
				string    s_val1 = string.Format("{0}", _cur_parts.value);
				string    s_val2 = string.Format("{0} << {1}", _curs_parts.value, _s_cnt);
				long      val1   = _cur_parts.value;
				long      val2   = _curs_parts.value << _s_cnt;
				long      val    = _use_diff == false ? val1 + val2 : (val2 >= val1 ? val2 - val1 : val1 - val2);
				string    s_err  = (val != value) ? string.Format("*** error *** [{0}]", val) : "";
				str = _use_diff ? (val2 >= val1 ? string.Format("{0} = {1} - {2} = {3} - {4} {5}, pre_shift = {6}", value, s_val2, s_val1, val2, val1, s_err, _pre_shift)
				                                : string.Format("{0} = {1} - {2} = {3} - {4} {5}, pre_shift = {6}", value, s_val1, s_val2, val1, val2, s_err, _pre_shift))
				                : string.Format("{0} = {1} + {2} = {3} + {4} {5}, pre_shift = {6}",                  value, s_val1, s_val2, val1, val2, s_err, _pre_shift);
            }
			return str;
		}

		public long value
		{
			// Returns the cache when it is valid; otherwise eval computes the value and caches it.
			get  {return this == null ? 0 : (_valid ? _value : eval());}
		}

		public bool valid
		{
			get  {return _valid;}
		}

		public Parts prev_parts
		{
			get  {return _prev_parts;}
		}

		public Parts first_parts
		{
			get  {return _first_parts;}
		}

		/// <summary>
		/// Setting an operand, the mode, the shift or alt_parts through these setters clears the
		/// cache, so the next read of value recomputes it.
		/// </summary>
		public Parts cur_parts
		{
			get  {return _cur_parts;}
			set
			{
				_valid = false;
				_cur_parts = value;
			}
		}

		public Parts curs_parts
		{
			get  {return _curs_parts;}
			set
			{
				_valid = false;
				_curs_parts = value;
			}
		}

		public Parts next_parts
		{
			get  {return _next_parts;}
			set  {_next_parts = value;}
		}

		public bool use_diff
		{
			get  {return _use_diff;}
			set
			{
				_valid = false;
				_use_diff = value;
			}
		}

		public int s_cnt
		{
			get  {return _s_cnt;}
			set
			{
				_valid = false;
				_s_cnt = value;
			}
		}
	
		public Wire wire
		{
			// A node that remove_dup linked to an equal-valued node reports that node's wire
			// instead of its own.
			get  {return alt_parts == null ? _wire : alt_parts._wire;}
			set  {_wire = value;}
		}

		public Parts alt_parts
		{
			get  {return _alt_parts;}
			set
			{
				_valid = false;
				_alt_parts = value;
			}
		}

		public int pre_shift
		{
			get  {return _pre_shift;}
			set  {_pre_shift = value;}
		}

		public FPWire fp_wire
		{
			get  {return _fp_wire;}
			set  {_fp_wire = value;}
		}
	}

	/// <summary>
	/// One chain for one target, with box[0] the root 1 and each later node linked to the next
	/// through next_parts. minimum and maximum bound the values that next accepts while searching.
	/// </summary>
	public class PartsBox
	{
		public long                   target, maximum, minimum;
		public int                    pre_shift;
		public List<Parts>            box;

		public PartsBox(long target, int size, int pre_shift)
		{
			Parts last_parts  = null;
			Parts prev_parts  = null;
			Parts cur_parts   = null;

			if (target < 0) {
				target = -target;
			}

			this.target    = target;
			// Values accepted in the search must lie strictly between 0 and 1.5 times the target;
			// for target 10 that is 1 to 14.
			this.maximum   = (long)(target*1.5);
			this.minimum   = 0;
			this.pre_shift = pre_shift;

			this.box = new List<Parts>();
			box.Add(new Parts());
			last_parts = box[0];
			prev_parts = last_parts;

			// last_parts stays the root here, so every new node starts as 1 + (1 << 1) = 3.
			// prev_parts advances so each node is linked to the one after it.
			for (int i = 1; i < size ; i++) {
				cur_parts = new Parts(last_parts, prev_parts);
				cur_parts.eval();
				prev_parts.next_parts = cur_parts;

				box.Add(cur_parts);
				prev_parts = cur_parts;
			}
		}

		/// <summary>
		/// Chain holding only the root, with no shift.
		/// </summary>
		public PartsBox(long target)
		{
			if (target < 0) {
				target = -target;
			}
			
			this.target    = target;
			this.maximum   = (long)(target*1.5);
			this.minimum   = 0;
			this.pre_shift = 0;
			box = new List<Parts>();
			box.Add(new Parts());
		}

		public Parts last_parts
		{
			get  {return box[box.Count - 1];}
		}

		/// <summary>
		/// For each node that is not 1 and not already an alias, every other node of the same value
		/// in any box gets alt_parts pointing to it. Aliased nodes are skipped as sources, so the
		/// first node met with a value becomes the one all other equal nodes share. For three nodes
		/// valued 7, the second and third point to the first.
		/// </summary>
		public static void remove_dup(List<PartsBox> parts_boxes)
		{
			foreach (var bp in parts_boxes) {
				foreach(var part in bp.box) {
					if (part.value == 1) {
						continue;
					} else if (part.alt_parts != null) {
						continue;
					}
					foreach(var bz in parts_boxes) {
						foreach(var part_z in bz.box) {
							if (part == part_z) {
								continue;
							} else if (part_z.value == part.value) {
								part_z.alt_parts = part;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Tries to make the last node equal target. First it pins the unshifted operand to the
		/// node before the last node and tries each earlier node as the shifted one; then it pins
		/// the shifted operand and tries each earlier node as the unshifted one. Module1.bingo gets
		/// the amount the shifted side must make for eval to give target. In add mode that is
		/// target − unshifted value; in subtract mode it is target + unshifted value. For target 13
		/// with unshifted 3, the shifted side must make 10, as 5 &lt;&lt; 1 does. The first success
		/// sets the matching mode and returns true.
		/// </summary>
		public bool fix_last(long target, IndentedList list)
		{
			Parts cur_parts;
			long  cur_val, curs_val;
			long  val;

				cur_parts  = last_parts;
				cur_parts.cur_parts = cur_parts.prev_parts;
				cur_val = cur_parts.cur_parts.value;
				val     = cur_val;
				// Count − 1 leaves out the last node itself.
				for (int i = 0 ; i < box.Count - 1 ; i++) {
					cur_parts.curs_parts = box[i];
					curs_val = cur_parts.curs_parts.value;
					if (Module1.bingo(target - val, curs_val, cur_parts, list)) {
						cur_parts.use_diff = false;
						return true;
					} else if (Module1.bingo(target + val, curs_val, cur_parts, list)) {
						cur_parts.use_diff = true;
						return true;
					}
				}

				cur_parts.curs_parts = cur_parts.prev_parts;
				curs_val = cur_parts.curs_parts.value;
				val     = curs_val;
				for (int i = 0 ; i < box.Count - 1 ; i++) {
					cur_parts.cur_parts = box[i];
					cur_val = cur_parts.cur_parts.value;
					if (Module1.bingo(target - cur_val, val, cur_parts, list)) {
						cur_parts.use_diff = false;
						return true;
					} else if (Module1.bingo(target + cur_val, val, cur_parts, list)) {
						cur_parts.use_diff = true;
						return true;
					}
				}
				return false;
		}

		/// <summary>
		/// Lists the non-root nodes one per line; returns null when the box holds only the root.
		/// </summary>
		public override string ToString()
		{
			string str = null;
			foreach(var bp in box) {
				if (bp.prev_parts == null) {
					continue;
				}
				str += (bp.ToString() + "\r\n");
			}
			return str;
		}

		/// <summary>
		/// Deep-copies src. Every node is cloned first, then each chain link that points into
		/// src.box is redirected to the clone at the same index. _alt_parts and _wire are not
		/// remapped and refer to what src's nodes referred to.
		/// </summary>
		public void copy(PartsBox src)
		{
			target   = src.target;
			maximum  = src.maximum;
			minimum  = src.minimum;
			pre_shift = src.pre_shift;
			box.Clear();
			foreach(var bp in src.box) {
				box.Add(new Parts(bp));
			}
			foreach(var bp in box) {
				bp._first_parts = map_parts(src, bp._first_parts);
				bp._prev_parts  = map_parts(src, bp._prev_parts);
				bp._cur_parts   = map_parts(src, bp._cur_parts);
				bp._curs_parts  = map_parts(src, bp._curs_parts);
				bp._next_parts  = map_parts(src, bp._next_parts);
			}
		}

		/// <summary>
		/// IndexOf matches by reference, since Parts does not override Equals. Null, and nodes
		/// outside src.box, come back unchanged.
		/// </summary>
		private Parts map_parts(PartsBox src, Parts parts)
		{
			int idx = parts == null ? -1 : src.box.IndexOf(parts);
			return idx < 0 ? parts : box[idx];
		}

		/// <summary>
		/// Splits the absolute constant into chunks, low bits first. Trailing zero bits go into
		/// pre_shift, and each chunk is the remaining number modulo const_mul_limit. After each
		/// chunk the number drops const_mul_bits bits plus any new trailing zeros, all added to
		/// pre_shift. Example with const_mul_limit 16 and const_mul_bits 4: 707 gives chunk 3 at
		/// shift 0, then 44 reduces to 11 at shift 6, and 3 + (11 &lt;&lt; 6) = 707. Zero yields an
		/// empty list.
		/// </summary>
		public static List<PartsBox> generate(long const_val, IndentedList list, Eiviron eiviron)
		{
			long       number = const_val < 0 ? -const_val : const_val;
			PartsBox   box;
			List<PartsBox> parts_boxes = new List<PartsBox>();
			List<long> extra  = new List<long>();
			long       vals;

			long       const_mul_limit = eiviron.const_mul_limit;
			int        const_mul_bits  = eiviron.const_mul_bits;
			int cnt = 0;

			int        min = 0;
			while (number != 0 && (number % 2) == 0) {
				number >>= 1;
				min++;
			}
			int pre_shift = min;

			while (number != 0) {
				vals   = number % const_mul_limit;
				box    = calc(vals, pre_shift, list);
				// calc may strip further zeros, so each node takes the box's final pre_shift.
				foreach(var pt in box.box) {
					pt.pre_shift = box.pre_shift;
				}
				extra.Add(box.last_parts.value << box.pre_shift);
				cnt    += box.box.Count - 1;			//calc doesn't count 1st element
				parts_boxes.Add(box);
				number >>= const_mul_bits;
				pre_shift += const_mul_bits;
				while (number != 0 && (number % 2) == 0) {
					number >>= 1;
					pre_shift++;
				}
			}
			return parts_boxes;
		}

		/// <summary>
		/// Strips trailing zeros into pre_shift, then tries chains of 1 to 16 nodes. For each
		/// length it stops when the last node equals target or fix_last completes it. Otherwise it
		/// advances the node before the last through next, until that node is the root or its
		/// search runs out. The last box built is returned even when no length succeeded. Target 1
		/// succeeds at once with the lone root.
		/// </summary>
		public static PartsBox calc(long target, int pre_shift, IndentedList list)
		{
			PartsBox   bpb = null;
			int        bp8;
			int        size   = 16;
			bool       fixed_cur_parts = false;
			while (target != 0 && (target % 2) == 0) {
				target >>= 1;
				pre_shift++;
			}

			for (bp8 = 1 ; bp8 <= size ; bp8++) {
				bpb = new PartsBox(target, bp8, pre_shift);
				do {
					if (bpb.last_parts.value == target
					 || (bp8 > 1 && bpb.fix_last(target, list))) {

						fixed_cur_parts = true;
						break;
					}
				} while (bpb.last_parts.prev_parts != bpb.last_parts.first_parts && bpb.last_parts.prev_parts.next(bpb.minimum, bpb.maximum));
				if (fixed_cur_parts) {
					break;
				}
			}

			return bpb;
		}
	}
}
