/*
 * ModWire describes how a Wire appears inside an expression: bits stripped from either end, zero
 * or sign bits added, an optional reduction (&, |, ^), logical not, double not and arithmetic
 * negation, or, with no wire, a plain constant in _value. Mutators such as ex_left, ex_right,
 * invert_neg, invert_not and the set_red methods change these settings and clear _valid. Most of
 * them log an error to the module list when link_counter shows the object is already referenced.
 * The minimum, maximum and bias getters then rerun set_wire_values lazily, and s_min, s_max, sd
 * and the width properties build on them. eval and eval_value compute the current number from the
 * wire's value, and vlog_str renders the same view as Verilog text padded to a requested width.
 */
using System.Windows.Forms;

namespace BELVIFEN
{
	public class ModWire
	{
		/// <summary>
		/// Signal being viewed; null means the view is the constant held in _value.
		/// </summary>
		private Wire _wire;
		private int _wire_width;
		private bool _force_unsigned;
		private Node _node;

		/// <summary>
		/// lg_* count bits added on the left (top) or right (bottom) side, st_* count bits stripped
		/// there; eval shifts the value left by lg_right and right by st_right.
		/// </summary>
		private int _lg_left;
		private int _st_left;
		private int _lg_right;
		private int _st_right;
		/// <summary>
		/// Number of references to this view; copies start again at 0.
		/// </summary>
		private int _link_counter;

		private long _value;
		private Module _module;
		/// <summary>
		/// Taken from the wire; when false, ever and never allow a noise margin around 0.
		/// </summary>
		private bool _certain;

		/// <summary>
		/// 0 means no reduction, otherwise Module.ope_and, ope_or or ope_ex_or.
		/// </summary>
		private int _ope;
		private bool _not;
		/// <summary>
		/// Double not, which normalises the value to 0 or 1; invert_not never leaves both _not and
		/// _notnot set.
		/// </summary>
		private bool _notnot;
		private bool _neg;
		/// <summary>
		/// Cached range and offset, trusted only while _valid is true; s_min and s_max add _bias to
		/// the bounds.
		/// </summary>
		private long _minimum;
		private long _maximum;
		private long _bias;
		private bool _valid;

		/// <summary>
		/// Selects the single bit at index bit by stripping width-1-bit bits on the left and bit
		/// bits on the right; for width 8 and bit 3 that gives st_left 4 and st_right 3, leaving
		/// one bit. A null wire or an out-of-range bit gives the constant 0 instead. _valid stays
		/// false, so the first range read recomputes it.
		/// </summary>
		public ModWire( Wire wire, int bit, Module module )
		{
			_lg_left = 0;
			_lg_right= 0;
			_link_counter = 0;
			_value = 0;
			_module = module;

			_ope = 0;
			_not = false;
			_notnot = false;
			_neg = false;
			_bias = 0;
			_valid = false;

			if( wire == null || bit < 0 || bit >= wire.width ){
				_wire = null;
				_st_left = 0;
				_st_right= 0;
				_certain = true;
				_minimum = 0;
				_maximum = 0;
			}else{
				// The strip counts are taken from the width of the wire returned by module.let,
				// after its bias is zeroed.
				_wire = module.let( "", module.mod_wire( wire ) );
				_wire.bias = 0;
				_st_left = _wire.width - 1 - bit;
				_st_right = bit;
				_certain  = wire.certain;
				_minimum = 0;
				_maximum = 1;/*bias無し*/
			}
		}

		public ModWire( ModWire mw )
		{
			if( mw == null ){
				// A null source leaves this error-named wire, with every other field at its
				// default, including a null _module.
				_wire = new Wire( "***error on ModWire copy constructor", true, 0, 0, 0, null );
			}else{
				_wire = mw._wire;
				_wire_width = mw._wire_width;
				_force_unsigned = mw._force_unsigned ;
				_value = mw._value;
				_node  = mw._node;

				_lg_left = mw._lg_left;
				_st_left = mw._st_left;
				_lg_right= mw._lg_right;
				_st_right= mw._st_right ;

				_ope = mw._ope;
				_certain = mw._certain;
				_neg = mw._neg;
				_not = mw._not;
				_notnot = mw._notnot;
				_minimum = mw._minimum;
				_maximum = mw._maximum;
				_bias    = mw._bias;
				_valid   = mw._valid;
                // @@リンクカウンタの扱い
				_link_counter = 0;

				_module = mw._module;
			}
		}

		/// <summary>
		/// A positive d_left or d_right adds that many bits on that side, and a negative one strips
		/// that many. For example, width 8 with d_left 2 and d_right -3 gives lg_left 2 and
		/// st_right 3, a 7-bit result.
		/// </summary>
		public ModWire( Wire wire, int d_left, int d_right, Module module )
		{
			/* modify bias optimize */
			Wire tw = null;

			/* check width less than 0 */
			if( wire != null && (wire.width + d_left + d_right) < 0 ){
				// Only a strictly negative width is warned about; exactly 0 goes silently to the
				// zero-width branch.
				module._list.Add( string.Format( "*** warning(ModWire): width < 0: wire({0}), d_left({1}), d_right({2})", wire.width, d_left, d_right ) );
			}
			// A null wire or a non-positive result width becomes a zero-width temporary wire. Only
			// non-negative d values are kept, as lg counts, since there is nothing to strip.
			if( wire == null || (wire.width + d_left + d_right) <= 0 ){

				/* width == 0 */
				tw = module.tmp_wire( true, 0, 0, 0 );
				tw.dests.Add( this );

				_wire = tw;
				_wire_width = 0;
				if( d_left >= 0 ) _lg_left = d_left;
				if( d_right >= 0 ) _lg_right = d_right;
			}else{
				// A biased wire that also has bits added or stripped is replaced by
				// module.simple(wire); with no width change, the biased wire is used as it is.
				if( wire.bias != 0 && (d_right != 0 || d_left != 0) ){
					/* bias on && with signal expansion */
					tw = module.simple( wire );
				}else{
					tw = wire;
				}
				// The view registers itself in the chosen wire's dests list.
				tw.dests.Add( this );
				_wire = tw;
				_wire_width = tw.width;

				if( d_left >= 0 ) _lg_left = d_left;
				else _st_left = -d_left;
				if( d_right >= 0 ) _lg_right = d_right;
				else _st_right = -d_right;
			}

			_ope = 0;
			_not = false;
			_notnot = false;
			_neg = false;
			_certain = (wire != null) ? wire.certain : true;
			set_wire_values();
			_link_counter = 0;
			_module = module;
		}

		/// <summary>
		/// A bare constant: no wire, the range collapsed to const_val, and no bias.
		/// </summary>
		public ModWire( long const_val, bool certain, Module module )
		{
			_wire = null;
			_wire_width = 0;
			_lg_left = 0;
			_st_left = 0;
			_lg_right = 0;
			_st_right = 0;

			_ope = 0;
			_neg = false;
			_not = false;
			_notnot = false;

			_value = const_val;
			_certain = certain;
			_minimum = const_val;
			_maximum = const_val;
			_bias = 0;
			_link_counter = 0;
            _module = module;
		}
		/* end of constructor */

		public void lc_chk( IndentedList list, string msg )
		{
			if( link_counter != 0 ){
				// Only logs; the caller passes msg to say where the check ran.
				list.Add( string.Format( "*** error(lc_chk): lc({0}) != 0 on {1} at {2}", link_counter, this, msg ) );
			}
		}

		public override string ToString()
		{
			// Renders through fstr at mod_width and sd, which reads _module._list.
			return fstr( _module._list );
		}

		/// <summary>
		/// Computes the view's current value from wire.value. It strips bits, applies any
		/// reduction, then not or notnot, then lg_right, then sign interpretation, and applies neg
		/// last. lg_left is not applied here.
		/// </summary>
		public long eval(IndentedList list)
		{
			long		val; // signalの現在値を保存
			int			width;// signalの現在の幅を保存
			bool		sgn;// signalの現在の符合付きフラグを保存
			bool		parity;

			if( wire == null ){
				return value;
			}

			if( wire.width == 0 ){
				// front_end.feなどのnullwireの可能性のあるモジュールを考慮
				return 0;
			}

			// gets Signal information which is before modified
			val   = wire.value;
			width = wire.width;
			sgn   = wire.sd;

			// Masking to the wire width and then to the narrower width drops the st_left top bits;
			// the shift below drops the st_right low bits.
			val &= Module1.mask( width );
			if( st_left != 0 ){
				width -= st_left;
				val &= Module1.mask( width );
			}
			if( st_right != 0 ){
				width -= st_right;
				val >>= st_right;
			}

			// A bare not/notnot without a reduction uses ope_or: the value is reduced to
			// 0/1 first, then the not/notnot step applies.
			int ope2 = ( (not || notnot) && ope == 0 ) ? Module.ope_or : ope;
			switch( ope2 ){
				case Module.ope_and:
					// AND gives 1 only when every remaining bit is set. Each reduction yields an
					// unsigned 1-bit result.
					val = ( val == Module1.mask( width ) ) ? 1 : 0;
					width = 1;
					sgn = false;
					break;
				case Module.ope_or:
					val = ( val != 0 ) ? 1 : 0;
					width = 1;
					sgn = false;
					break;
				case Module.ope_ex_or:
					// Parity walk: for 1011, parity starts at 1 from bit 0, flips at bit 1, stays
					// at bit 2 and flips at bit 3, giving 1 for three set bits.
					parity = ( val & 1 ) != 0;
					while( val != 0 ){
						val /= 2;
						if( ( val & 1 ) != 0 ) parity = !parity;
					}
					val = parity ? 1 : 0;
					width = 1;
					sgn = false;
					break;
			}
			if( not ){
				val = ( val == 0 ) ? 1 : 0;
				width = 1;
				sgn = false;
			}
			if( notnot ){
				val = ( val != 0 ) ? 1 : 0;
				width = 1;
				sgn = false;
			}
			// Extending on the right appends zero bits, so the value shifts left and the width
			// grows.
			if( lg_right != 0 ){
				width += lg_right;
				val <<= lg_right;
			}
			// The top bit of the final width is read as a sign: at width 4, val 10 (1010) becomes
			// 10 - 16 = -6. Reductions and not clear sgn first, so their 0 or 1 results stay
			// non-negative.
			if( sgn && !force_unsigned ){
				if( ( val & Uty.pow( 2, width - 1 ) ) != 0 ){
					val -= Uty.pow( 2, width );
				}
			}

			if( neg ) val = -val;

			return val;
		}

		// JMC(ope対応)
		public void ex_left( int d )
		{
			if( link_counter != 0 ){
				// The error is only logged; the modification still goes ahead.
				_module._list.Add( string.Format( "*** error(ex_left): mw({0}) to modify is already reffered", _wire ) );
			}
			_valid = false;
			if( _wire == null ){
				_wire = _module.tmp_wire( _certain, 0, 0, _value );
				_value = 0;
			}
			if( _wire.bias != 0 ){
				_wire = _module.simple( _wire );
			}
			_lg_left += d;
			if( _lg_left < 0 ){
				_st_left += -_lg_left;
				_lg_left = 0;
			}
		}

		/// <summary>
		/// Works like ex_left on the right side. A constant is not turned into a wire but rescaled
		/// in place through Uty.ex_val with d.
		/// </summary>
		public void ex_right( int d )
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(ex_right): mw({0}) to modify is already reffered", _wire ) );
			}
			_valid = false;
			if( _wire == null ){
				_value = Uty.ex_val( _value, d, _module );
				return;
			}
			if( _wire.bias != 0 ){
				_wire = _module.simple( _wire );
			}
			_lg_right += d;
			if( _lg_right < 0 ){
				_st_right += -_lg_right;
				_lg_right = 0;
			}
		}

		public void invert_value()
		{
			// Only the constant _value changes; the flags, the wire and the cached range stay
			// untouched.
			_value = -_value;
		}

		/// <summary>
		/// Toggles arithmetic negation, so two calls restore the sign. A constant folds into its
		/// negated value. A zero-width wire becomes the constant -bias, read through the
		/// recomputing getter.
		/// </summary>
		public void invert_neg()
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(invert_neg): mw({0}) to modify is already reffered", this ) );
			}
			if( _wire == null ){
				set_const_value( -_value );
			}else if( _wire.width == 0 ){
				// front_end.feなどの信号の幅が0の可能性があるモジュールを考慮
				set_const_value( -bias );
			}else{
				if( _wire.bias != 0 ){
					_wire = _module.simple( _wire );
				}
				_neg = (!_neg ? true : false);

				_valid = false;
			}
		}

		/// <summary>
		/// Toggles logical not. When _not is set the view becomes notnot, otherwise it becomes not,
		/// so successive calls run not, notnot, not, matching !x, !!x, !!!x = !x.
		/// </summary>
		public void invert_not()
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(invert_not): mw({0}) to modify is already reffered", _wire ) );
			}
			if( wire == null ){
				// A constant folds straight to its logical inverse, and a zero-width wire folds
				// according to _bias.
				set_const_value( (_value == 0) ?  1 : 0 );
			}else if( _wire.width == 0 ){
				// front_end.feなどの信号の幅が0の可能性があるモジュールを考慮
				set_const_value( (_bias == 0) ? 1 : 0 );
			}else{
				if( _wire.bias != 0 ){
					_wire = _module.simple( _wire );
				}
				_valid = false;
				if( _not )
				{
					_notnot = true;
					_not = false;
				}
				else
				{
					_not = true;
					_notnot = false;
				}
			}
		}

		/// <summary>
		/// Clears the reduction; a constant is first moved into a temporary wire, so the view keeps
		/// a wire afterwards.
		/// </summary>
		public void reset_redope()
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(reset_redope): mw({0}) to modify is already reffered", _wire ) );
			}
			if( _wire == null ){
				_wire = _module.tmp_wire( _certain, 0, 0, _value );
			}
			if( _wire.bias != 0 ){
				_wire = _module.simple( _wire );
			}
			_ope = 0;
			_valid = false;
		}
		// JMC(reduction対応)
		public void set_redand()
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(redand): mw({0}) to modify is already reffered", _wire ) );
			}
			if( _wire == null ){
				_wire = _module.tmp_wire( _certain, 0, 0, _value );
			}
			if( _wire.bias != 0 ){
				_wire = _module.simple( _wire );
			}
			_ope = Module.ope_and;
			_valid = false;
		}
		/// <summary>
		/// Unlike the AND and XOR variants, a constant folds straight to 0 or 1 here, and a
		/// zero-width wire folds according to _bias. The error report also checks that _module and
		/// its list exist.
		/// </summary>
		public void set_redor()
		{
			if( link_counter != 0 && _module != null && _module._list != null){
				_module._list.Add( string.Format( "*** error(set_redor): mw({0}) to modify is already reffered", _wire ) );
			}
			if( _wire == null ){
				set_const_value( (_value != 0 ? 1 : 0) );
			}else if( _wire.width == 0 ){
				// front_end.feなどの信号の幅が0の可能性があるモジュールを考慮
				set_const_value( (_bias != 0 ? 1 : 0) );
			}else{
				if( _wire.bias != 0 ){
					_wire = _module.simple( _wire );
				}
				_ope = Module.ope_or;
				_valid = false;
			}
		}
		public void set_redexor()
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(redexor): mw({0}) to modify is already reffered", _wire ) );
			}
			if( _wire == null ){
				_wire = _module.tmp_wire( _certain, 0, 0, _value );
			}
			if( _wire.bias != 0 ){
				_wire = _module.simple( _wire );
			}
			_ope = Module.ope_ex_or;
			_valid = false;
		}
		/* end of method */

		public void set_redope( int ope )
		{
			if( link_counter != 0 ){
				_module._list.Add( string.Format( "*** error(set_redope): mw({0}) to modify is already reffered", _wire ) );
			}
			if( _wire == null ){
				_wire = _module.tmp_wire( _certain, 0, 0, _value );
			}
			if( _wire.bias != 0 ){
				_wire = _module.simple( _wire );
			}
			_ope = ope;
			_valid = false;
		}
		/* end of method */

		public void set_mod_values( IndentedList list )
		{
			if( wire == null || wire.width == 0 ){
				_minimum = 0;
				_maximum = 0;
			}else{
				long min = wire.minimum;
				long max = wire.maximum;
				int width = wire.width;
				bool sd = wire.sd;
				string ope_str = null;

				if( st_left != 0 ){
					width -= st_left;
					if( sd ){
						min = ( min > Uty.sigmin(width) ) ? min : Uty.sigmin(width);
						max = ( max < Uty.sigmax(width) ) ? max : Uty.sigmax(width);
					}else{
						min = ( min > 0 ) ? min : 0;
						max = ( max < Uty.unsmax(width) ) ? max : Uty.unsmax(width);
					}

				}
				if( st_right != 0 ){
					width -= st_right;
					min >>= st_right;
					max >>= st_right;
				}

				if( ope != 0 || not || notnot )
				{
					width = 1;
					sd = false;
					min = 0;
					max = 1;
					switch( ope ){
						case Module.ope_and:
							ope_str = "&";
							break;
						case Module.ope_or:
							ope_str = "|";
							break;
						case Module.ope_ex_or:
							ope_str = "^";
							break;
						default:
							ope_str = "";
							break;
					}
					if( not ) ope_str = "!" + ope_str;
					if( notnot ) ope_str = "!!" + ope_str;
				}

				if( lg_right != 0 ){
					width += lg_right;
					min <<= lg_right;
					max <<= lg_right;
				}
				if( neg ){
					long temp;
					// Negation swaps the bounds: 2..5 becomes -5..-2, and 0..1 becomes -1..0.
					temp = min; min = -max; max = -temp;
				}

				_minimum = min;
				_maximum = max;
			}
		}
		/* end of method */

		public void set_unsigned()
		{
			// Afterwards eval, eval_value and vlog_str stop reading the top bit as a sign bit.
			_force_unsigned = true;
		}
		/* end of method */

		// a non-negative operand is zero-extended by one bit before a signed multiply
		public bool is_need_signed()
		{
			// True exactly when s_min is non-negative.
			return !sd;
		}
		/* end of method */

		public void set_const_value( long value )
		{
			// Going through the wire setter drops the wire and clears _valid, and every count and
			// flag is reset, so later reads see a plain value.
			wire = null;
			_ope = 0;
			_neg = false;
			_notnot = false;
			_not = false;

			_lg_right= 0;
			_lg_left = 0;
			_st_right = 0;
			_st_left = 0;
			_maximum = value;
			_minimum = value;
			_value = value;
			_bias = 0;
		}


        public static ModWire dup(ModWire mw)
        {
			// Null-safe copy that goes through the copy constructor.
			return (mw == null) ? null : new ModWire( mw );
		}

        /// <summary>
        /// 与えられたWireの情報からModWireレンジを計算し直す(予測値なども含めて)
        /// </summary>
		public void set_wire_values()
		{
			// Setting _valid first stops the range getters reached through this method's ToString
			// in error messages from re-entering it.
			_valid = true;
			if( wire == null ){
				set_const_value( _value );
			}else{
				_certain = _wire.certain;
				long maximum, minimum;

				// Reduction or not results lie in 0..1, or -1..0 when negated, shifted left by
				// lg_right.
				if( _ope != 0 || _not || _notnot )
				{
					// A reduction or not yields 0 or 1, moved by lg_right through Uty.ex_val; neg
					// turns that into -one..0.
					long one = Uty.ex_val( 1, _lg_right, _module );
					minimum = (neg) ? -one : 0;
					maximum = (neg) ? 0 : one;
					_minimum = minimum;
					_maximum = maximum;
					_bias = 0;
					if( _wire.bias != 0 ){
						_module._list.Add( string.Format( "*** error(set_wire_values): reduction ope on bias at module({0}), mod_wire({1})", _module.name, this ) );
					}
				}
				else
				{
					// in case of signal modification
					long sub, mask;

					// With top bits stripped, the wire's range is clamped to the narrower width
					// and then widened to include 0. A range of 5..10 becomes 0..10, and -10..-5
					// becomes -10..0.
					if( _st_left != 0 )
					{
						mask = Uty.max_value( _wire.width - _st_left, _wire.sd );
						sub	 = Uty.min_value( _wire.width - _st_left, _wire.sd );
						maximum = (_wire.maximum < mask) ? _wire.maximum : mask;
						minimum = (_wire.minimum > sub ) ? _wire.minimum : sub;
						if( maximum > 0 && minimum > 0 )
							minimum = 0;
						else if( maximum < 0 && minimum < 0 )
							maximum = 0;

						if( _wire.bias != 0 ){
							_module._list.Add( string.Format( "*** error(set_wire_values): st_left on bias at module({0}), mod_wire({1})", _module.name, this ) );
						}
					}else{
						maximum = _wire.maximum;
						minimum = _wire.minimum;
					}

					bool flag = ( st_right != 0 ) || ( st_left != 0 );
					// Both bounds and the bias are moved right by st_right and then left by
					// lg_right, through Uty.ex_val with a negated count for the strip.
					long max = Uty.ex_val( maximum, - st_right, _module );
					long min = Uty.ex_val( minimum, - st_right, _module );
					long _max = max;
					long _min = min;
					maximum = Uty.ex_val( _max, _lg_right, _module );
					minimum = Uty.ex_val( _min, _lg_right, _module );
					long bias = Uty.ex_val( Uty.ex_val( _wire.bias, -st_right, _module ), lg_right, _module );
					// neg swaps and negates the bounds and negates the bias.
					_maximum = (_neg) ? -minimum : maximum;
					_minimum = (_neg) ? -maximum : minimum;
					_bias = (_neg) ? -bias : bias;
				}
			}
		}

		/// <summary>
		/// Forces an unsigned 0..1 range with no bias and returns this for chaining; _valid is not
		/// changed, so a later lazy recompute can overwrite it.
		/// </summary>
		public ModWire set_flag_range()
		{
			_minimum = 0;
			_maximum = 1;
			_bias = 0;
			_force_unsigned = true;
			return this;
		}
		/* end of method */

		public string vlog_str( int width, bool sd, bool neg2, IndentedList list )
		{
			string str = "", left_str = null, right_str = null, body_str = null, unit_str = "d";
			bool wire_sd = (wire != null && wire.width != 0 ) ? wire.sd : false;

			// A constant or zero-width wire prints as a sized decimal with a sign prefix. For -5
			// at width 8 this is "-8'd5" when Uty.log2(5) is at most 8, and the size is never
			// below 1.
			if( wire == null || wire.width == 0 ){
				long val = ( neg2 ) ? -value : value;
				bool neg3 = ( val < 0 ) ? true : false;
				long val2 = ( val < 0 ) ? -val : val;
				int width2 = Uty.log2( val2 );
				if( width2 == 0 ) width2 = 1;
				int width3 = ( width > width2 ) ? width : width2;
				str = string.Format( "{0}{1}'{2}{3}", (neg3 ? "-" : ""), width3, unit_str, val2 );
			}else{
				// modification
				left_str = "";
				// A bare not or notnot is printed through the OR-reduction branch.
				int ope2 = (not || notnot) && ope == 0 ? Module.ope_or : ope;
				if( ope2 != 0 ){
					body_str = Module1.make_body_str( wire, st_left, st_right );
					int size = wire.width - st_left - st_right;

					// The operator prefix is added only when more than one bit remains, since
					// reducing a single bit is the bit itself.
					if( size > 1 )
					{
						switch( ope2 )
						{
							case Module.ope_and:
								body_str = string.Format( "&{0}", body_str );
								break;
							case Module.ope_or:
								body_str = string.Format( "|{0}", body_str );
								break;
							case Module.ope_ex_or:
								body_str = string.Format( "^{0}", body_str );
								break;
						}
					}
					// Only not adds "~"; notnot prints the reduced expression alone.
					if( not ) body_str = string.Format( "~{0}", body_str );

					right_str = ( lg_right != 0 ) ? string.Format( "{0}'d0", lg_right ) : "";
					int lg_l = ( width > 0 ) ? width - 1 - lg_right : lg_left;
					left_str = ( lg_l > 0 ) ? string.Format( "{0}'d0", lg_l ) : ( lg_l == 0 ) ? "" : "/*error*/";
				}else{
					int key_st_left = st_left;
					int key_lg_left = lg_left;
					if( width > 0 ){
						// diff is the requested width minus the view's own width. Wire width 8
						// with no changes and width 6 gives diff -2, so key_st_left becomes 2 and
						// the body covers the low 6 bits.
						int diff = width - wire.width + st_left + st_right - lg_left - lg_right;
						if( diff < 0 ){
							key_lg_left += diff;
							if( key_lg_left < 0 ){
								key_st_left -= key_lg_left;
								key_lg_left = 0;
							}
						}else{
							key_lg_left += diff;
						}
					}
					right_str = ( lg_right != 0 ) ? string.Format( "{0}'d0", lg_right ) : "";
					body_str = Module1.make_body_str( wire, key_st_left, st_right );
					if( key_lg_left > 0 ){
						// A signed wire not forced unsigned is padded by repeating its top kept
						// bit: three copies of bit 7 print as {3{name[7]}}, one copy as name[7],
						// and a 1-bit wire as its bare name. Otherwise the padding is zeros, such
						// as 3'd0.
						if( wire.sd && !force_unsigned ){
							int place = wire.width - 1 - key_st_left;
							string str2 = ( wire.width == 1 ) ? wire.name : string.Format( "{0}[{1}]", wire.name, place );

							if( key_lg_left == 1 )
								left_str = str2;
							else
								left_str = string.Format( "{{{0}{{{1}}}}}", key_lg_left, str2 );
							// name [ place ]
						}else
							left_str = string.Format( "{0}'d0", key_lg_left );
					}else{
						left_str = "";
					}
				}
				// Parts are concatenated top first: left pad, body, then right zeros.
				if( left_str != "" && right_str != "" ){
					body_str = string.Format( "{{{0}, {1}, {2}}}", left_str, body_str, right_str );
				}else if( left_str != "" ){
					body_str = string.Format( "{{{0}, {1}}}", left_str, body_str );
				}else if( right_str != "" ){
					body_str = string.Format( "{{{0}, {1}}}", body_str, right_str );
				}
		
				// The minus sign appears only when exactly one of neg and neg2 is set.
				str = ( neg != neg2 ) ? "-" + body_str : body_str;
			}

			return str;
		}
		/* end of method */

		public string fstr( IndentedList list )
		{
			// Without explicit arguments, the width comes from mod_width and the sign from sd.
			return fstr( mod_width, sd, list );
		}

		public string fstr()
		{
			return fstr( null );
		}

		public string fstr( int width, bool sd, IndentedList list )
		{
			return this.vlog_str( width, sd, false, list );
		}

		public string fstr( int width, bool sd, bool neg2, IndentedList list )
		{
			return vlog_str( width, sd, neg2, list );
		}
		/* end of method */

		public static string fstr( ModWire mw, IndentedList list )
		{
			// A null view prints as "null".
			return ( mw == null ) ? "null" : mw.fstr( list );
		}
		/* end of static method */

		public long eval_red( long val, int width, int ope, IndentedList list )
		{
			int op1;
			int[] array = null;
			int i, ope2;
			ulong uval;

			// Any ope outside 5..7 or a non-positive width is logged, and val is returned
			// unchanged.
			if( ope >= 8 || ope <= 4 ){
				list.Add( string.Format( "*** error(eval_red): illegal ope({0})", ope ) );
				return val;
			}
			if( width <= 0 ){
				list.Add( "*** error(eval_red): width <= 0" );
				return val;
			}
			// Bits are unpacked least significant first after Uty.conv_su.
			uval = Uty.conv_su( val );
			array = new int[ width ];
			for( i = 0 ; i < width ; i++ ){
				array[ i ] = (int)(uval % 2);
				uval >>= 1;
			}
			op1 = (( array[ 0 ] != 0 ) ? 1 : 0 );
			// XOR over 110 with width 3: op1 starts at 0, becomes 1 at bit 1, then 0 at bit 2,
			// giving 0.
			for( i = 1 ; i < width ; i++ ){
				ope2 = ope;
				switch( ope2 ){
					case Module.ope_and:
						op1 = ( op1 != 0 && array[ i ] != 0 ) ? 1 : 0;
						break;
					case Module.ope_or:
						op1 = ( op1 != 0 || array[ i ] != 0 ) ? 1 : 0;
						break;
					case Module.ope_ex_or:
						op1 = ( op1 != array[ i ] ) ? 1 : 0;
						break;
					default:
						break;
				}
			}
			return op1;
		}
		/* end of method */


		public long eval_value( IndentedList list )
		{
			long val;
			ulong uval, width2;
			int width;
			bool sgn;

			if( _wire == null ){
				return value;
			}

			if( _wire.width == 0 ){
				// front_end.feなどのnullwireの可能性のあるモジュールを考慮
				return 0;
			}

			// gets Signal information which is before modified
			val   = _wire.value;
			if( _st_right != 0 ){
				val = Uty.ex_val( val, -st_right, _module );
			}

			// gets Signal Data
			width = _wire.width - _st_right - _st_left;
			width2 = (ulong)Uty.exp2( width );
			uval = width2 - 1;

			val &= (long)uval;
			// sgn is true when anything is stripped or not or notnot is set. The sign is then
			// skipped, so only an unstripped, un-notted signed wire has its top bit read as a
			// sign.
			sgn = (( st_left == 0 ) && ( st_right == 0 ) && ( !not ) && ( !notnot )) ? false : true;
			uval = width2 / 2;
			if( _wire.sd && (! force_unsigned ) && (( val & ( long )uval ) != 0 ) && ( !sgn )){
				val -= (long)width2;
			}

			if( _ope != 0 ){
				val = eval_red( val, width, _ope, list );
			}
			if( _not )
				val = ( val == 0 ) ? 1 : 0;
            //JMC(advfixed) notかnotnotのどちらか
			if( _notnot )
				val = ( val != 0 ) ? 1 : 0;
			if( _neg ) val = -val;
			if( _lg_right != 0 ) val = Uty.ex_val( val, _lg_right, _module );

			return val;
		}
		/* end of method */

		public bool ever( int noise_bits, IndentedList list )
		{
			long newsmax, newsmin;

			if( wire == null || wire.width == 0 ) return ( value != 0 ) ? true : false;

			if( st_right != 0 || st_left != 0 || ope != 0 || not ) return false;
			// An uncertain wire gets a noise margin of Uty.exp2(noise_bits) - 1 around 0, and a
			// certain one gets none. The result is true only when the whole s_min..s_max range
			// lies outside that margin.
			newsmax = ( ( !certain ) ? ( Uty.exp2( noise_bits ) - 1 ) : ( 0 ) );
			newsmin = -newsmax;
		    return ( s_max >= newsmin && s_min <= newsmax ) ? false : true;
		}

		/// <summary>
		/// True only when the view is surely zero. not, lg_right or a reduction answer false, and
		/// otherwise the whole range must sit inside the noise margin.
		/// </summary>
		public bool never( int noise_bits, IndentedList list )
		{ 
			long newsmax, newsmin;

			if( not ) return false;
			if( wire == null || wire.width == 0 ) return ( value == 0 ) ? true : false;
			if( lg_right != 0 || ope != 0 ) return false;

			newsmax = ( ( !certain ) ? ( Uty.exp2( noise_bits ) - 1 ) : ( 0 ) );
			newsmin = -newsmax;
			return ( s_max <= newsmax && s_min >= newsmin ) ? true : false;
		}


		/// <summary>
		/// Copies only the negation flags and recomputes the range straight away.
		/// </summary>
		public void copy_negnot( ModWire mw )
		{
			_neg = mw._neg;
			_not = mw._not;
			_notnot = mw._notnot;
			set_wire_values();
		}
		/// <summary>
		/// Copies the view and its cached range but keeps this object's _wire_width,
		/// _force_unsigned and _module. The link counter restarts at 0.
		/// </summary>
		public void copy( ModWire mw )
		{
			_wire    = mw.wire;
			_node    = mw.node;
			_lg_left = mw.lg_left;
			_st_left = mw.st_left;
			_lg_right= mw.lg_right;
			_st_right= mw.st_right;
			_link_counter = 0;

			_certain = mw._certain;
			_ope     = mw._ope;
			_not     = mw._not;
			_notnot  = mw._notnot;
			_neg     = mw._neg;
			_minimum = mw._minimum;
			_maximum = mw._maximum;
			_bias    = mw._bias;
			_value   = mw.value;
			_valid   = mw._valid;
		}
		/* end of method */

		/* iterator */
        /// <summary>
        /// ModWireクラスが保持しているWireオブジェクトを参照(get)、参照変更(set)
        /// 参照変更された場合(setされた場合)は、自動的に_valid(include bias)をfalseに変更。
        /// </summary>
		public Wire wire
		{
			get  { return _wire; }
			set
			{
				 _wire = value;//iterator内で、参照先を変更
				 _valid = false;//setされたら、setする前の_validはfalseになっていないといけない
			}
		}

		/// <summary>
		/// Assigned only by constructors; ex_left, ex_right and simplification change _wire without
		/// updating it.
		/// </summary>
		public int wire_width
		{
			get { return _wire_width; }
		}

		public bool force_unsigned
		{
			get { return _force_unsigned; }
		}

		public Node node
		{
			get { return _node; }
			set { _node = value;}
		}

		public bool certain 
		{ 
			get { return _certain; }
		}

		/// <summary>
		/// False only when no count, reduction or negation flag is set.
		/// </summary>
		public bool modified
		{
			get =>
				( _lg_left == 0 && _st_left == 0 && _lg_right == 0 && _st_right == 0 && _ope == 0 && !_not && !_neg && !_notnot ) ? false : true;
		}

		public int ope
		{
			get { return _ope; }
		}

		public bool neg
		{
			get { return _neg; }
		}

		public bool not
		{
			get { return _not; }
		}

		public bool notnot
		{
			get { return _notnot; }
		}

		public int lg_left
		{
			get { return _lg_left; }
		}

		public int lg_right
		{
			get { return _lg_right; }
		}

		public int st_left
		{
			get { return _st_left; }
		}

		public int st_right
		{
			get { return _st_right; }
		}

		public long minimum
		{
			// Lazily reruns set_wire_values whenever a mutator has cleared _valid; maximum and
			// bias below do the same.
			get{
				if( !_valid ) set_wire_values();
				return _minimum;
			}
		}

		public long maximum
		{
			get { if( !_valid ) set_wire_values(); return _maximum; }
		}

		public long bias
		{
			get { if( !_valid ) set_wire_values(); return _bias; }
		}

		public long value
		{
			get { return _value; }
		}

		public bool sd
		{
			// Signed means the biased minimum is below 0.
			get { return (s_min >= 0) ? false : true; }
		}

		public long s_max
		{
			// Real bounds are the cached range shifted by the bias.
			get { return maximum + bias; }
		}

		public long s_min
		{
			get { return minimum + bias; }
		}

		public int s_width
		{
			get { return Uty.width( s_min, s_max ); }
		}

		public int mod_width
		{
			get {
				// A constant's width covers 0 and its value, so -5 uses Uty.width(-5, 0). A
				// reduction or not is 1 bit, and anything else uses s_width.
				return ( wire == null ) ? Uty.width( 0 < _value ? 0 : _value, 0 > _value ? 0 : _value ) : ( ( ope == 0 && !not && !notnot ) ? s_width : 1 );
			}
		}

		public int link_counter
		{
			// Mutators check this and log an error when it is nonzero.
			get { return _link_counter; }
			set { _link_counter = value; }
		}
		/* end of property */
	}
}
