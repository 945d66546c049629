/*
 * Derives one-bit flag wires (sign, zero, overflow, underflow, NaN) for a single Link's value and
 * emits the logic for them through Module. Each flag is built on first read of its public property
 * by a private _make_ method and then cached behind a _done flag. Complementary pairs such as
 * zero/n_zero, zero_val/n_zero_val, over_nan/n_over_nan and detectable/undetectable are built as
 * the NOT of the partner when the partner already exists. Constant inputs are folded away, so
 * results can be null, constant wires or the link's own wires rather than new gates. Eiviron
 * settings (noise_bits, nan_wire, nan_result) pick the formulas, and nan_proc and nan_filter apply
 * the NaN result policy to boolean outputs.
 */
namespace BELVIFEN
{
	public class CommonWires
	{
		/// <summary>
		/// Source link: its man, exp, of, uf and nan wires are the inputs to every derived flag;
		/// the value is man's raw content plus man.bias.
		/// </summary>
		private Link _link;


		/// <summary>
		/// Suffix appended to each generated wire name, so flags from different CommonWires
		/// instances in one module get distinct names.
		/// </summary>
		private string _name;
		private Module _module;
		private IndentedList _list;
		private Eiviron _eiviron;


		/// <summary>
		/// Each cached wire has a separate _done flag because null is a legitimate result (no such
		/// signal), so a null field cannot mean "not yet built". Throughout, a wire with width 0
		/// and nonzero bias is treated as constant true, and width 0 with bias 0 as constant false.
		/// </summary>
		private Wire _plus_val;
		private bool _plus_val_done;
		private Wire _plus;
		private bool _plus_done;
		private Wire _minus_val;
		private bool _minus_val_done;
		private Wire _minus;
		private bool _minus_done;
		private Wire _zero_val;
		private bool _zero_val_done;
		private Wire _zero;
		private bool _zero_done;
		private Wire _n_zero_val;
		private bool _n_zero_val_done;
		private Wire _n_zero;
		private bool _n_zero_done;
		private Wire _over_nan;
		private bool _over_nan_done;
		private Wire _n_over_nan;
		private bool _n_over_nan_done;
		private Wire _of;
		private bool _of_done;
		private Wire _uf;
		private bool _uf_done;
		private Wire _nan;
		private bool _nan_done;
		private Wire _over;
		private bool _over_done;
		private Wire _detectable;
		private bool _detectable_done;
		private Wire _undetectable;
		private bool _undetectable_done;
		private Wire _positive;
		private bool _positive_done;
		private Wire _negative;
		private bool _negative_done;
		private Wire _near_zero;
		private bool _near_zero_done;
		private Wire _certain_zero;
		private bool _certain_zero_done;


		/// <summary>
		/// Only stores references; no logic is emitted until a flag property is first read.
		/// </summary>
		public CommonWires (Module module, Link link, string name, IndentedList list, Eiviron eiviron)
		{
			_link = link;
			_name = name;
			_module = module;
			_list = list;
			_eiviron = eiviron;
		}




		/// <summary>
		/// Builds a new Link whose man is a one-bit boolean derived from result under the NaN
		/// policy in nan_result: 0 passes result through, negative forces false on NaN (result
		/// &amp; ~nan), positive forces true on NaN (result | nan). nan here is this instance's
		/// derived NaN flag for _link, not a field of the new link. Constant true or false inputs
		/// produce constant outputs instead of gates.
		/// </summary>
		public	Link nan_proc(string name, Wire result)
		{
			Link link = null;

			link = new Link(name, -1);

			// No possible NaN, or policy 0: man is simply result, and null or constant false
			// result gives constant false.
			if (nan == null || nan.never || _eiviron.nan_result == 0)
			{
				if (result == null || result.never)
				{
					link.man.set_prop(0, 0, 0);
				}
				else if (result.ever)
				{
					link.man.set_prop(0, 0, 1);
				}
				else
				{
					_module.make_let(link.man, result);
					link.man.copy(result);
				}
			}
			else if (_eiviron.nan_result < 0)
			{
				// Negative policy: a certain NaN or a false result gives constant false; a
				// constant-true result reduces to NOT nan.
				if (nan.ever || result == null || result.never)
				{
					link.man.set_prop(0, 0, 0);
				}
				else if (result.ever)
				{
					link.man.set_prop(0, 1, 0);
					_module.make_not(link.man, nan);
				}
				else
				{
					link.man.set_prop(0, 1, 0);
					_module.make_and_not(link.man, result, nan);
				}
			}
			else
			{
				// Positive policy: a certain NaN or constant-true result gives constant true; an
				// absent result reduces to nan alone.
				if (nan.ever || result != null && result.ever)
				{
					link.man.set_prop(0, 0, 1);
				}
				else if (result == null || result.never)
				{
					_module.make_let(link.man, nan);
					link.man.set_prop(0, 1, 0);
				}
				else
				{
					_module.make_or(link.man, result, nan);
					link.man.set_prop(0, 1, 0);
				}
			}


			// Nan state
			if (nan != null && !(nan.never) && _eiviron.nan_result == 0)
			{
				// Only under policy 0 is NaN carried into the new link as a state, since the other
				// policies already folded it into man.
				if (nan.ever)
				{
					// With nan_wire set, NaN gets its own wire; otherwise it is encoded by setting
					// both of and uf, which _make_nan and _make_over decode as of & uf and of ^
					// uf.
					if (_eiviron.nan_wire)
					link.nan = new Wire(name + "_nan", true, 0, 0, 1);
					else
					{
						link.of = new Wire(name + "_of", true, 0, 0, 1);
						link.uf = new Wire(name + "_uf", true, 0, 0, 1);
					}

				}
				else 
				{
					if (_eiviron.nan_wire)
					{
						link.nan = new Wire(name + "_nan", true, 0, 1, 0);
						_module.make_let(link.nan, nan);
					}
					else
					{
						link.of = new Wire(name + "_of", true, 0, 1, 0);
						_module.make_let(link.of, nan);
						link.uf = new Wire(name + "_uf", true, 0, 1, 0);
						_module.make_let(link.uf, nan);

					}

				}
			}
			return link;
		}

		/// <summary>
		/// Same NaN policy as nan_proc but returns a bare Wire. With policy 0 or no possible NaN,
		/// the input object itself is returned, not a copy, so callers may get back the wire they
		/// passed in.
		/// </summary>
		public Wire nan_filter(string name, Wire @in)
		{
			
			
			Wire results = null;
			if (nan == null || nan.never || _eiviron.nan_result == 0)
			{
				results = @in;

			}
			else
			{

				results = new Wire(name);

				// Negative policy gives in & ~nan and positive gives in | nan, with constant cases
				// folded as in nan_proc.
				if (_eiviron.nan_result  < 0)
				{
					if (nan != null && nan.ever || @in == null || @in.never)
					{
						results.set_prop(0, 0, 0);
					}
					else if (@in.ever)
					{
						results.set_prop(0, 1, 0);
						// A constant-true input makes the result just NOT nan, replacing the wire
						// created above.
						results = _module.not(nan);

					}
					else
					{
						results.set_prop(0, 1, 0);
						_module.make_and_not(results, @in, nan);
					}

				}
				else
				{
					if (nan != null && nan.ever || @in != null && @in.ever)
					{
						results.set_prop(0, 0, 1);
					}
					else if (@in == null || @in.never)
					{
						_module.make_let(results, nan);
						results.set_prop(0, 1, 0);

					}
					else
					{

						_module.make_or(results, @in, nan);
						results.set_prop(0, 1, 0);
					}
				}
			}
			return results;
		}









		/// <summary>
		/// Inverts orig with a "~" node: constant false becomes a constant-true wire, constant true
		/// becomes null (no signal), and a null orig logs an error to list and returns null.
		/// </summary>
		private Wire _make_not(string name, Wire orig, IndentedList list, Eiviron eiviron)
		{
			Wire results = null;


			if (orig == null)
			{
				list.Add(string.Format("*** error(_make_not): orig is null for {0}", name));
				return null;
			}

			if (orig == null || ((orig.width == 0) && (orig.bias == 0)))
			{
				results = new Wire(name, true, 0, 0, 1);
			}
			else if ((orig != null && ((orig.width == 0) && (orig.bias != 0))))
			{
				results = null;

			}
			else
			{
				results = new Wire(name, true, 0, 1, 0);
				_module.make_node("~{0}", _eiviron.and_or_delay,
							  results, orig);
			}
			return results;
		}

		/// <summary>
		/// plus_val is true when the value is at least exp. Example with exp = 4, bias 0, man range
		/// -3..10: neither shortcut applies, d_plus = 3 - man spans -7..6, and it is negative
		/// exactly when man is 4 or more, so its sign is the flag.
		/// </summary>
		private Wire _make_plus_val()
		{

			long exp;
			long max;
			long min;
			long plus;
			Wire plus_sum = null;

			string sstr = null;
			if (_plus_val_done)
			{
				return _plus_val;
			}
			else
			{
				_plus_val_done = true;
			}
			// A certain link uses no noise bits, so the threshold comes from Uty.exp2 of 0 instead
			// of the environment's noise_bits.
			int noise_bits =
				(_link.certain
				? 0
				: _eiviron.noise_bits);
			;



			exp = Uty.exp2(noise_bits, "make_plus_val", _list);



			// The real value range is the stored range shifted by bias.
			max = _link.man.maximum + _link.man.bias;
			min = _link.man.minimum + _link.man.bias;
			// A certain uf, or a range entirely below exp, means plus_val can never be set, so it
			// is null.
			if (_link.uf != null && _link.uf.ever || max < exp)
			{
				_plus_val = null;
			}
			else if (_link.uf == null || _link.uf.never)
			{
				// The whole range is at or above exp, so the flag is constant true.
				if (min >= exp)
					_plus_val = new Wire("plus_val" + _name, true, 0, 0, 1);
				else
				{
					// d_plus holds exp - 1 - value, so its range is the reversed and shifted value
					// range; the constant folds the bias in, giving (exp - bias - 1) - raw.
					plus_sum = new Wire("d_plus" + _name, _link.certain, exp - max - 1, exp - min - 1, 0);
					plus = exp - _link.man.bias - 1;
					sstr = Uty.value_str(plus, plus_sum.width, plus_sum.sd);
					// When exp equals bias + 1 the constant is zero, so a plain negation replaces
					// the subtraction.
					if (exp != _link.man.bias + 1)
					{
						_module.make_node(sstr + " - {0}", _eiviron.add_sub_delay, plus_sum, _link.man);
					}
					else
					{
						_module.make_neg(plus_sum, _link.man);
					}

					_plus_val = new Wire("plus_val" + _name, true, 0, 1, 0);
					// make_let_sgn takes the sign of d_plus, which is set when value > exp - 1.
					_module.make_let_sgn(_plus_val, plus_sum);

				}
			}

			else
			{
				if (min >= exp)
				{
					_plus_val = new Wire("plus_val" + _name, true, 0, 1, 0);
					_plus_val = _module.not(_link.uf);
				}
				else
				{
					plus_sum = new Wire("d_plus" + _name, _link.certain, exp - max - 1, exp - min - 1, 0);
					plus = exp - _link.man.bias - 1;
					sstr = Uty.value_str(plus, plus_sum.width, plus_sum.sd);
					if (exp != _link.man.bias + 1)
					{
						_module.make_node(sstr + " - {0}", _eiviron.add_sub_delay, plus_sum, _link.man);
					}
					else
					{
						_module.make_neg(plus_sum, _link.man);
					}
					_plus_val = new Wire("plus_val" + _name, true, 0, 1, 0);
					// With a possible uf, the sign result is masked by ~uf so a set uf clears
					// plus_val.
					_module.make_node("{0} & ~{1}", _eiviron.and_or_delay, _plus_val
						  , plus_sum.msb(), _link.uf);
				}
			}

			return _plus_val;
		}
	
	

	

		/// <summary>
		/// plus = plus_val | of: a set of counts as positive. Either input constant true gives
		/// constant true.
		/// </summary>
		private Wire _make_plus()
		{
			if (_plus_done)
			{
				return _plus;
			}

			_plus_done = true;
			if ((plus_val != null && (((plus_val.width == 0) && (plus_val.bias != 0))))
							|| _link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0))))
			{
				_plus = new Wire("plus" + _name, true, 0, 0, 1);
				return _plus;
			}

			// Both inputs absent or false: returns null, leaving _plus null but marked done.
			if (plus_val == null || ((plus_val.width == 0) && (plus_val.bias == 0)))
			{
				if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					return null;
				}
			}

			if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
			{
				_plus = plus_val;
				return _plus;
			}

			if (plus_val == null || (((plus_val.width == 0) && (plus_val.bias == 0))))
			{
				_plus = _link.of;
				return _plus;
			}

			// Both inputs are real signals, so an OR gate is emitted.
			_plus = new Wire("plus" + _name, true, 0, 1, 0);
			_module.make_or(_plus, plus_val, _link.of);
			return _plus;
		}

		/// <summary>
		/// minus_val is true when the value is at most -exp. Example with exp = 4, bias 0, range
		/// -10..5: d_minus = man + 3 spans -7..8 and is negative exactly when man is -4 or less.
		/// </summary>
		private Wire _make_minus_val()
		{ 

			long exp;
			long max;
			long min;

			Wire minus_sum = null;

			long minus;

			string sstr = null;





			if (_minus_val_done)
			{
				return _minus_val;
			}
			else
			{
				_minus_val_done = true;
			}
			int noise_bits =
				(_link.certain
					? 0
					: _eiviron.noise_bits);
			;


			exp = Uty.exp2(noise_bits, "make_minus_val", _list);

			max = _link.man.maximum + _link.man.bias;
			min = _link.man.minimum + _link.man.bias;

			// A certain of, or a range entirely above -exp, means minus_val can never be set.
			if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0)))
				|| min > -exp)
			{
				_minus_val = null;
			}
			else if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
			{
				if (max <= -exp)
					_minus_val = new Wire("minus_val" + _name, true, 0, 0, 1);
				else
				{
					_minus_val = new Wire("minus_val" + _name, true, 0, 1, 0);
					// If bias - 1 + exp is zero, man itself already has the needed sign, so no
					// adder node is emitted.
					if (_link.man.bias - 1 + exp != 0)
					{
						// d_minus holds value + exp - 1, so its range is the value range shifted
						// by exp - 1.
						minus_sum = new Wire("d_minus" + _name, _link.certain, min + exp - 1, max + exp - 1, 0);
						minus = _link.man.bias - 1 + exp;
						sstr = Uty.value_str(minus, minus_sum.width, minus_sum.sd);
						_module.make_node("{0} + " + sstr, _eiviron.add_sub_delay, minus_sum, _link.man);
						_module.make_let_sgn(_minus_val, minus_sum);
					}
					else
					{
						_module.make_let_sgn(_minus_val, _link.man);
					}
				}
			}
			else if (max <= -exp)
			{
				_minus_val = new Wire("minus_val" + _name, true, 0, 1, 0);
				_minus_val = _module.not(_link.of);
			}
			else
			{
				_minus_val = new Wire("minus_val" + _name, true, 0, 1, 0);
				if (_link.man.bias - 1 + exp != 0)
				{
					minus_sum = new Wire("d_minus" + _name, _link.certain, min - 1 + exp, max - 1 + exp, 0);
					minus = _link.man.bias - 1 + exp;
					sstr = Uty.value_str(minus, minus_sum.width, minus_sum.sd);

					_module.make_node("{0} +  " + sstr, _eiviron.add_sub_delay, minus_sum, this._link.man);
					_minus_val = new Wire("minus_val" + _name, true, 0, 1, 0);
					// With a possible of, the sign is masked by ~of so a set of clears minus_val.
					_module.make_node("{0} & ~{1}", _eiviron.and_or_delay, _minus_val
						  , minus_sum.msb(), _link.of);
				}
				else
				{
					_module.make_node("{0} & ~{1}", _eiviron.and_or_delay, _minus_val
						  , _link.man.msb(), _link.of);
				}
			}
			return _minus_val;
		}

		/// <summary>
		/// minus = minus_val | uf, mirroring _make_plus with uf in place of of.
		/// </summary>
		private Wire _make_minus()
		{
			if (_minus_done)
			{
				return _minus;
			}

			_minus_done = true;
			if ((minus_val != null && (((minus_val.width == 0) && (minus_val.bias != 0))))
				|| _link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
			{
				_minus = new Wire("minus" + _name, true, 0, 0, 1);
				return _minus;
			}

			if (minus_val == null || ((minus_val.width == 0) && (minus_val.bias == 0)))
			{
				if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					return null;
				}
			}

			if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
			{
				_minus = _minus_val;
				return _minus;
			}
			if (minus_val == null || (((minus_val.width == 0) && (minus_val.bias == 0))))
			{
				_minus = _link.uf;
				return _minus;
			}
			_minus = new Wire("minus" + _name, true, 0, 1, 0);
			_module.make_or(_minus, minus_val, _link.uf);
			return _minus;
		}


		/// <summary>
		/// zero_val is true when the value lies strictly between -exp and exp. If n_zero_val was
		/// already built, its inverse is reused instead of emitting a second reduction.
		/// </summary>
		private Wire _make_zero_val()
		{
			long exp;

			long max;
			long min;
			if (_zero_val_done)
			{
				return _zero_val;
			}

			_zero_val_done = true;
			if (_n_zero_val_done)
			{
				_zero_val = _module.not(n_zero_val);
				return _zero_val;
			}
			int noise_bits =
				(_link.certain
				? 0
				: _eiviron.noise_bits);
			;
			int noise = noise_bits;


			exp = Uty.exp2(noise_bits, "make_zero_val", _list);

			max = _link.man.maximum + _link.man.bias;
			min = _link.man.minimum + _link.man.bias;
			// Example with exp = 4: range 5..9 gives constant false, range -3..3 gives constant
			// true, range -8..2 needs logic.
			if (min >= exp || max <= -exp)
			{
				_zero_val = new Wire("zero_val" + _name, true, 0, 0, 0);
			}
			else if (min > -exp && max < exp)
			{
				_zero_val = new Wire("zero_val" + _name, true, 0, 0, 1);
			}
			else
			{
				_zero_val = new Wire("zero_val" + _name, true, 0, 1, 0);
				ModWire s;
				// The selected bits of a_man (s_man when noise is 0) are OR-reduced by the "|"
				// ope; zero_val is that reduction inverted.
				if (noise != 0)
				{
					s = new ModWire(a_man, 0, noise);
				}
				else
				{
					s = new ModWire(s_man, 0, noise);
				}
				s.ope = "|";
				_module.make_not(_zero_val, s);
			}
			return _zero_val;
		}

		/// <summary>
		/// zero = zero_val &amp; ~over_nan: a value counts as zero only when no overflow or NaN
		/// state is set. An existing n_zero is inverted instead.
		/// </summary>
		private Wire _make_zero()
		{
			if (_zero_done)
			{
				return _zero;
			}

			if (_n_zero_done)
			{
				_zero = _module.not(n_zero);
			}
			else if (over_nan == null || (((over_nan.width == 0) && (over_nan.bias == 0))))
			{
				// No possible overflow or NaN, so zero is just zero_val.
				_zero = zero_val;
			}
			else if (zero_val != null && ((zero_val.width == 0) && ((zero_val.bias != 0))))
			{
				// zero_val is constant true, so only the over_nan term remains, taken from
				// n_over_nan.
				_zero = n_over_nan;
			}
			else if (over_nan != null && (((over_nan.width == 0) && (over_nan.bias != 0)))
				|| zero_val == null || ((zero_val.width == 0) && (zero_val.bias == 0)))
			{
				_zero = null;
			}
			else
			{
				_zero = new Wire("zero" + _name, true, 0, 1, 0);
				_module.make_and_not(_zero, zero_val, over_nan);
			}
			// The done flag is set only after a branch has run, unlike the other builders, which
			// set it first.
			_zero_done = true;
			return _zero;
		}
	
	

	

	

		/// <summary>
		/// Mirror of _make_zero_val: the same ranges decide constant results, with the constants
		/// swapped, and the same OR reduction is used without inversion.
		/// </summary>
		private Wire _make_n_zero_val()
		{
			long exp;

			long Max;
			long min;
			if (_n_zero_val_done)
			{
				return _n_zero_val;
			}

			_n_zero_val_done = true;
			if (_zero_val_done)
			{
				_n_zero_val = _module.not(zero_val);
				return _n_zero_val;
			}
			int noise_bits =
				(_link.certain
				? 0
				: _eiviron.noise_bits);
			;
			int noise = noise_bits;

			exp = Uty.exp2(noise_bits, "make_n_zero_val", _list);

			Max = _link.man.maximum + _link.man.bias;
			min = _link.man.minimum + _link.man.bias;


			if (min >= exp || Max <= -exp)
			{
				_n_zero_val = new Wire("n_zero_val" + _name, true, 0, 0, 1);
			}
			else if (min > -exp && Max < exp)
			{
				_n_zero_val = new Wire("n_zero_val" + _name, true, 0, 0, 0);
			}
			else
			{
				_n_zero_val = new Wire("n_zero_val" + _name, true, 0, 1, 0);
				ModWire s;
				if (noise != 0)
				{
					s = new ModWire(a_man, 0, noise);
				}
				else
				{
					s = new ModWire(s_man, 0, noise);
				}
				s.ope = "|";
				_module.make_let(_n_zero_val, s);
			}
			return _n_zero_val;
		}

		/// <summary>
		/// n_zero = n_zero_val | over_nan, so an overflow or NaN counts as nonzero; each absent
		/// input drops out and either constant-true input gives constant true.
		/// </summary>
		private Wire _make_n_zero()
		{
			if (_n_zero_done)
			{
				return _n_zero;
			}

			if (_zero_done)
			{
				_n_zero = _module.not(zero);
			}
			else if (n_zero_val == null || (((n_zero_val.width == 0) && (n_zero_val.bias == 0))))
			{
				_n_zero = over_nan;
			}
			else if (over_nan == null || (((over_nan.width == 0) && (over_nan.bias == 0))))
			{
				_n_zero = n_zero_val;
			}
			else if ((n_zero_val != null && (((n_zero_val.width == 0) && (n_zero_val.bias != 0))))
				|| over_nan != null && ((((over_nan.width == 0) && ((over_nan.bias != 0))))))
			{
				_n_zero = new Wire("n_zero" + _name, true, 0, 0, 1);
			}
			else
			{
				_n_zero = new Wire("n_zero" + _name, true, 0, 1, 0);
				_module.make_or(_n_zero, n_zero_val, over_nan);
			}
			_n_zero_done = true;
			return _n_zero;
		}
	
	

	/// <summary>
	/// over_nan = of | uf | nan, with the nan term used only when nan_wire is enabled. Any of the
	/// three being constant true gives constant true, and absent inputs drop out of the OR.
	/// </summary>
	private Wire _make_over_nan()
		{
			Wire results = null;

			if (_over_nan_done)
			{
				return _over_nan;
			}

			if (_n_over_nan_done)
			{
				_over_nan = _module.not(n_over_nan);
			}
			else if (link.of != null && ((link.of.width == 0) && ((link.of.bias != 0)))
				  || link.uf != null && ((link.uf.width == 0) && ((link.uf.bias != 0)))
				  || link.nan != null && ((link.nan.width == 0) && ((link.nan.bias != 0))))
			{
				_over_nan = new Wire("over_nan" + _name, true, 0, 0, 1);
			}
			else if (!_eiviron.nan_wire || _link.nan == null || ((_link.nan.width == 0) && (_link.nan.bias == 0)))
			{
				// Without a nan term the result may be uf or of itself, or null when both are
				// absent.
				if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					_over_nan = _link.uf;
				}
				else if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					_over_nan = _link.of;
				}
				else
				{
					_over_nan = new Wire("over_nan" + _name, true, 0, 1, 0);
					_module.make_or(_over_nan, _link.of, _link.uf);

				}
			}
			else
			{
				if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
					{
						_over_nan = _link.nan;
						// This early exit must set the done flag itself because it skips the
						// common assignment at the end.
						_over_nan_done = true;
						return _over_nan;
					}
				}
				_over_nan = new Wire("over_nan" + _name, true, 0, 1, 0);
				if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					_module.make_or(_over_nan, _link.uf, _link.nan);

				}
				else if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					_module.make_or(_over_nan, _link.of, _link.nan);
				}

				else
				{
					// All three are live, so two OR gates are chained through an intermediate
					// wire.
					results = new Wire("over_nan_a" + _name, true, 0, 1, 0);
					_module.make_or(results, _link.of, _link.uf);

					_module.make_or(_over_nan, results, _link.nan);

				}
			}
			_over_nan_done = true;
			return _over_nan;
		}

		/// <summary>
		/// n_over_nan = NOT (of | uf); a constant-true of or uf makes it null. An existing over_nan
		/// is inverted instead.
		/// </summary>
		private Wire _make_n_over_nan()
		{
			if (_n_over_nan_done)
			{
				return _n_over_nan;
			}

			if (_over_nan_done)
			{
				_n_over_nan = _module.not(over_nan);
			}
			else if (link.of != null && ((link.of.width == 0) && ((link.of.bias != 0)))
				  || link.uf != null && ((link.uf.width == 0) && ((link.uf.bias != 0))))
			{
				_n_over_nan = null;
			}
			else if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
			{
				_n_over_nan = _module.not(_link.uf);
			}
			else if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
			{
				_n_over_nan = _module.not(_link.of);
			}
			else
			{
				_n_over_nan = new Wire("n_over_nan" + _name, true, 0, 1, 0);

				_module.make_nor(_n_over_nan, _link.of, _link.uf);
			}
			_n_over_nan_done = true;
			return _n_over_nan;
		}
	


	

		/// <summary>
		/// of is the link's of flag with NaN excluded: masked by ~nan when nan_wire is set, and by
		/// ~uf otherwise, because in that encoding of and uf together mean NaN.
		/// </summary>
		private Wire _make_of()
		{
			if (_of_done)
			{
				return _of;
			}

			_of_done = true;
			// A constant-true nan makes of always masked off, so it is null; an absent nan leaves
			// link.of unchanged.
			if (_eiviron.nan_wire)
			{
				if (_link.nan != null && ((_link.nan.width == 0) && ((_link.nan.bias != 0)))
					|| _link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					_of = null;
				}
				else if (_link.nan == null || ((_link.nan.width == 0) && (_link.nan.bias == 0)))
				{
					_of = _link.of;
				}
				else if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0))))
				{
					_of = _module.not(_link.nan);
				}
				else
				{
					_of = new Wire("of_" + _name, true, 0, 1, 0);
					_module.make_and_not(_of, _link.of, _link.nan);

				}
			}
			else
			{
				// A constant-true uf masks of off completely; a constant-true of reduces to NOT
				// uf.
				if (_link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0)))
					|| _link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					_of = null;
				}
				else if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					_of = _link.of;
				}
				else if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0))))
				{
					_of = _module.not(_link.uf);
				}
				else
				{
					_of = new Wire("of_" + _name, true, 0, 1, 0);
					_module.make_and_not(_of, _link.of, _link.uf);

				}
			}
			return _of;
		}

	

		/// <summary>
		/// Mirror of _make_of for uf: masked by ~nan with nan_wire, and by ~of without it.
		/// </summary>
		private Wire _make_uf()
		{
			if (_uf_done)
			{
				return _uf;
			}

			_uf_done = true;
			if (_eiviron.nan_wire)
			{
				if (_link.nan != null && ((_link.nan.width == 0) && ((_link.nan.bias != 0)))
					|| _link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					_uf = null;
				}
				else if (_link.nan == null || ((_link.nan.width == 0) && (_link.nan.bias == 0)))
				{
					_uf = _link.uf;
				}
				else if (_link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
				{
					_uf = _module.not(_link.nan);
				}
				else
				{
					_uf = new Wire("uf_" + _name, true, 0, 1, 0);
					_module.make_and_not(_uf, _link.uf, _link.nan);

				}
			}
			else
			{
				if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0)))
					|| _link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					_uf = null;
				}
				else if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				{
					_uf = _link.uf;
				}
				else if (_link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
				{
					_uf = _module.not(_link.of);
				}
				else
				{
					_uf = new Wire("uf_" + _name, true, 0, 1, 0);
					_module.make_and_not(_uf, _link.uf, _link.of);

				}
			}
			return _uf;
		}

		
	

		
		/// <summary>
		/// nan = link.nan | (of &amp; uf), folding constants and absent inputs. Both of and uf
		/// constant true, or nan constant true, gives constant true.
		/// </summary>
		private Wire _make_nan()
		{
			Wire results = null;


			if (_nan_done)
			{
				return _nan;
			}

			_nan_done = true;
			// && binds tighter than ||, so this reads (of true and uf true) or nan true.
			if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0)))
				&& _link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0)))
				|| _link.nan != null && ((_link.nan.width == 0) && ((_link.nan.bias != 0))))
			{
				_nan = new Wire("nan_" + _name, true, 0, 0, 1);

			}
			else if (_link.nan == null || ((_link.nan.width == 0) && (_link.nan.bias == 0)))
			{
				if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0))
					|| _link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
				{
					_nan = null;

				}
				else if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0))))
				{
					_nan = _link.uf;
				}
				else if (_link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
				{
					_nan = _link.of;
				}
				else
				{
					_nan = new Wire("nan_" + _name, true, 0, 1, 0);
					_module.make_and(_nan, _link.of, _link.uf);

				}
			}
			else if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0))
				|| _link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
			{
				// of or uf absent removes the AND term, leaving only link.nan.
				_nan = _link.nan;
			}
			else
			{
				_nan = new Wire("nan_" + _name, true, 0, 1, 0);
				if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0))))
				{
					_module.make_or(_nan, _link.nan, _link.uf);

				}
				else if (_link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
				{
					_module.make_or(_nan, _link.nan, _link.of);
				}
				else
				{
					// Every input is live, so of & uf goes through an intermediate wire before the
					// OR with nan.
					results = new Wire("nan_a" + _name, true, 0, 1, 0);
					_module.make_and(results, _link.of, _link.uf);

					_module.make_or(_nan, _link.nan, results);

				}
			}
			return _nan;
		}
	

		/// <summary>
		/// over is true for a genuine overflow or underflow that is not NaN. With nan_wire it is
		/// (of | uf) &amp; ~nan; without it, it is of ^ uf, since both set encodes NaN.
		/// </summary>
		private Wire _make_over()
		{
			if (_over_done)
			{
				return _over;
			}

			_over_done = true;
			// Neither of nor uf can be set, so there is no overflow at all.
			if ((_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
				&& (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0))))
			{
				_over = null;
			}
			else if (_eiviron.nan_wire)
			{
				if (_link.nan != null && ((_link.nan.width == 0) && ((_link.nan.bias != 0))))
				{
					_over = null;
				}
				else if (_link.nan == null || ((_link.nan.width == 0) && (_link.nan.bias == 0)))
				{
					// With no nan wire, over_nan already equals of | uf.
					_over = over_nan;
				}
				else if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0)))
						|| _link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
				{
					_over = _module.not(_link.nan);
				}
				else
				{
					_over = new Wire("over_" + _name, true, 0, 1, 0);
					if (_link.of != null && (_link.of.width != 0 || _link.of.bias != 0)
						&& (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0))))
					{
						_module.make_and_not(_over, _link.of, _link.nan);
					}
					else if ((_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
						&& _link.uf != null && (_link.uf.width != 0 || _link.uf.bias != 0))
					{
						_module.make_and_not(_over, _link.uf, _link.nan);
					}
					else
					{
						_module.make_and_not(_over, over_nan, _link.nan);
					}
				}
			}
			else if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0)))
				  && _link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
			{
				_over = null;
			}
			else if (_link.of == null || ((_link.of.width == 0) && (_link.of.bias == 0)))
			{
				_over = _link.uf;
			}
			else if (_link.uf == null || ((_link.uf.width == 0) && (_link.uf.bias == 0)))
			{
				_over = _link.of;
			}
			else if (_link.of != null && ((_link.of.width == 0) && ((_link.of.bias != 0))))
			{
				_over = _module.not(_link.uf);
			}
			else if (_link.uf != null && ((_link.uf.width == 0) && ((_link.uf.bias != 0))))
			{
				_over = _module.not(_link.of);
			}
			else
			{
				_over = new Wire("over_" + _name, true, 0, 1, 0);

				// Both of and uf are live signals, so an exclusive OR separates a single overflow
				// from the NaN case where both are set.
				_module.make_exor(_over, _link.of, _link.uf);
			}

			return _over;
		}

		/// <summary>
		/// detectable is n_zero filtered by the NaN policy, or the inverse of undetectable if that
		/// was built first.
		/// </summary>
		private Wire _make_detectable()
		{
			if (_detectable_done)
			{
				return _detectable;
			}

			if (_undetectable_done)
			{
				_detectable = _module.not(_undetectable);
			}
			else
			{
				_detectable = nan_filter("detectable" + _name, n_zero);
			}
			_detectable_done = true;

			return _detectable;
		}

		/// <summary>
		/// undetectable is zero filtered by the NaN policy, or the inverse of detectable if that
		/// was built first.
		/// </summary>
		private Wire _make_undetectable()
		{

			if (_undetectable_done)
			{
				return _undetectable;
			}

			if (_detectable_done)
			{
				_undetectable = _module.not(_detectable);
			}
			else
			{
				_undetectable = nan_filter("undetectable" + _name, zero);
			}
			_undetectable_done = true;
			return _undetectable;
		}

		/// <summary>
		/// positive and negative apply the NaN policy to plus and minus, which already include of
		/// and uf respectively.
		/// </summary>
		private Wire _make_positive()
		{
			if (_positive_done)
			{
				return _positive;
			}

			_positive_done = true;

			_positive = nan_filter("positive" + _name, plus);

			return _positive;
		}

		private Wire _make_negative()
		{
			if (_negative_done)
			{
				return _negative;
			}

			_negative_done = true;
			_negative = nan_filter("negative" + _name, minus);

			return _negative;
		}

		/// <summary>
		/// near_zero is zero only for an uncertain link and null for a certain one; certain_zero
		/// below is the exact opposite split.
		/// </summary>
		private Wire _make_near_zero()
		{
			if (_near_zero_done)
			{
				return _near_zero;
			}

			_near_zero_done = true;
			if (_link.certain)
			{
				return null;
			}

			_near_zero = zero;
			return _near_zero;
		}

		private Wire _make_certain_zero()
		{
			if (_certain_zero_done)
			{
				return _certain_zero;
			}

			_certain_zero_done = true;
			if (!_link.certain)
			{
				return null;
			}

			_certain_zero = zero;
			return _certain_zero;
		}

	

		/// <summary>
		/// Same object as _link; the builders use it and _link interchangeably.
		/// </summary>
		public Link link
		{
			get
			{
				Link l = _link;
				return l;
			}
		}


		/// <summary>
		/// Not cached: each read calls _module.smpl again, as do the other s_ and a_ getters.
		/// </summary>
		public Wire s_man
		{
			get
			{
				Wire w = _module.smpl(_link.man);
				return w;
			}
		}

		public Wire a_man
		{
			get
			{
				Wire w = _module.abs(_link.man);
				return w;
			}
		}
		public Wire s_exp
		{
			get
			{
				Wire w = _module.smpl(_link.exp);
				return w;
			}
		}
		public Wire a_exp
		{
			get
			{
				Wire w = _module.abs(_link.exp);
				return w;
			}
		}
		public Wire s_of
		{
			get
			{
				Wire w = _module.smpl(_link.of);
				return w;
			}
		}
		public Wire s_uf
		{
			get
			{
				Wire w = _module.smpl(_link.uf);
				return w;
			}
		}
		public Wire s_nan
		{
			get
			{
				Wire w = _module.smpl(_link.nan);
				return w;
			}
		}


		/// <summary>
		/// Each flag getter returns the cache when its done flag is set and otherwise calls the
		/// builder, which also sets the flag, so the logic is emitted at most once.
		/// </summary>
		public Wire zero_val
		{
			get
			{
				Wire w;
				if (_zero_val_done)
				{
					w = _zero_val;
				}
				else
				{
					w = this._make_zero_val();
				}
				return w;
			}

		}

		public Wire n_zero_val
		{
			get
			{
				Wire w;
				if (_n_zero_val_done)
				{
					w = _n_zero_val;
				}
				else
				{
					w = this._make_n_zero_val();
				}
				return w;
			}

		}


		/// <summary>
		/// zero may depend on over_nan, zero_val and n_over_nan, and reading it first makes a later
		/// n_zero read come out as NOT zero.
		/// </summary>
		public Wire zero
		{
			get
			{
				{
					Wire w;
					if (_zero_done)
					{
						w = _zero;
					}
					else
					{
						w = this._make_zero();
					}
					return w;
				}

			}
		}


		public Wire n_zero
		{
			get
			{
				Wire w;
				if (_n_zero_done)
				{
					w = _n_zero;
				}
				else
				{
					w = this._make_n_zero();
				}
				return w;
			}
		}
		
		public Wire over_nan
		{
			get
			{
				Wire w;
				if (_over_nan_done)
				{
					w = _over_nan;
				}
				else
				{
					w = this._make_over_nan();
				}
				return w;
			}
		}
		
		public Wire n_over_nan
		{
			get
			{
				Wire w;
				if (_n_over_nan_done)
				{
					w = _n_over_nan;
				}
				else
				{
					w = this._make_n_over_nan();
				}
				return w;
			}
		}
	
	
	
		/// <summary>
		/// plus_val is null when the value can never reach exp.
		/// </summary>
		public Wire plus_val
		{
			get
			{
				Wire w;
				if (_plus_val_done)
				{
					w = _plus_val;
				}
				else
				{
					w = this._make_plus_val();
				}
				return w;
			}
		}
		
		public Wire plus
		{
			get
			{
				Wire w;
				if (_plus_done)
				{
					w = _plus;
				}
				else
				{
					w = this._make_plus();
				}
				return w;
			}
		}
		
		public Wire minus_val
		{
			get
			{
				Wire w;
				if (_minus_val_done)
				{
					w = _minus_val;
				}
				else
				{
					w = this._make_minus_val();
				}
				return w;
			}
		}
		
		public Wire minus
		{
			get
			{
				Wire w;
				if (_minus_done)
				{
					w = _minus;
				}
				else
				{
					w = this._make_minus();
				}
				return w;
			}
		}

		/// <summary>
		/// over can be null when neither of nor uf can be set, or when NaN is certain.
		/// </summary>
		public Wire over
		{
			get
			{
				Wire w;
				if (_over_done)
				{
					w = _over;
				}
				else
				{
					w = this._make_over();
				}
				return w;
			}
		}
		
		public Wire of
		{
			get
			{
				Wire w;
				if (_of_done)
				{
					w = _of;
				}
				else
				{
					w = this._make_of();
				}
				return w;
			}
		}
		
		public Wire uf
		{
			get
			{
				Wire w;
				if (_uf_done)
				{
					w = _uf;
				}
				else
				{
					w = this._make_uf();
				}
				return w;
			}
		}
		
		public Wire nan
		{
			get
			{
				Wire w;
				if (_nan_done)
				{
					w = _nan;
				}
				else
				{
					w = this._make_nan();
				}
				return w;
			}
		}
		
		/// <summary>
		/// Reading detectable first fixes undetectable as its inverse, and the reverse holds too.
		/// </summary>
		public Wire detectable
		{
			get
			{
				Wire w;
				if (_detectable_done)
				{
					w = _detectable;
				}
				else
				{
					w = this._make_detectable();
				}
				return w;
			}
		}

		public Wire undetectable
		{
			get
			{
				Wire w;
				if (_undetectable_done)
				{
					w = _undetectable;
				}
				else
				{
					w = this._make_undetectable();
				}
				return w;
			}
		}

		public Wire positive
		{
			get
			{
				Wire w;
				if (_positive_done)
				{
					w = _positive;
				}
				else
				{
					w = this._make_positive();
				}
				return w;
			}
		}

		public Wire negative
		{
			get
			{
				Wire w;
				if (_negative_done)
				{
					w = _negative;
				}
				else
				{
					w = this._make_negative();
				}
				return w;
			}
		}
		
		/// <summary>
		/// null for a certain link, and in that case the done flag stays set so the null is kept.
		/// </summary>
		public Wire near_zero
		{
			get
			{
				Wire w;
				if (_near_zero_done)
				{
					w = _near_zero;
				}
				else
				{
					w = this._make_near_zero();
				}
				return w;
			}
		}
		
		/// <summary>
		/// null for an uncertain link, otherwise the same wire as zero.
		/// </summary>
		public Wire certain_zero
		{
			get
			{
				Wire w;
				if (_certain_zero_done)
				{
					w = _certain_zero;
				}
				else
				{
					w = this._make_certain_zero();
				}
				return w;
			}
		}
	}
}	
