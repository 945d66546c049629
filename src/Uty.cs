/*
 * Static helpers shared across the program. They classify source tokens, parse numbers with a
 * fallback of zero and hand out integer ids from static slot lists. They also do power-of-two
 * arithmetic that reports range overflow into a Module's error list, and turn value ranges into
 * bit widths and back. Other helpers format Verilog-style bit ranges and sized decimal literals.
 * The id lists and std_funcs are static, so all callers share them.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace BELVIFEN{
	public class Uty{

		static public string header1 = 
			""
			;

		static public string header2 = 
			""
			;

		static public string header3 = 
			""
			;

		/// <summary>
		/// Slot i being true means id i is taken; unique_module_id creates the list on first use
		/// and reuses the lowest false slot.
		/// </summary>
		static public List<bool> module_id_list;

		static public List<bool> func_id_list;

		static public string[] src_lines;

		// Standard functions: name, input count, output count and coder. The names with a leading
		// '_' and "let" are the ones Proc allocates for operators; the others are called by name.
		static public StdFunc[] std_funcs = {
			new StdFunc("inport", 1, 1){ coder = Coders.inport_coder },
			new StdFunc("outport", 1, 1){ coder = Coders.outport_coder },
			new StdFunc("let", 1, 1){ coder = Coders.let_coder },
			new StdFunc("_let", 1, 1){ coder = Coders.let_coder },
			new StdFunc("_neg", 1, 1){ coder = Coders.neg_coder },
			new StdFunc("_add", 2, 1){ coder = Coders.add_coder },
			new StdFunc("_sub", 2, 1){ coder = Coders.sub_coder },
			new StdFunc("_neg_add", 2, 1){ coder = Coders.neg_add_coder },
			new StdFunc("_neg_sub", 2, 1){ coder = Coders.neg_sub_coder },
			new StdFunc("_mul", 2, 1){ coder = Coders.mul_coder },
			new StdFunc("_mull", 2, 1){ coder = Coders.mull_coder },
			new StdFunc("_div", 2, 1){ coder = Coders.div_coder },
			new StdFunc("_pow", 2, 1){ coder = Coders.power_coder },
			new StdFunc("_if", 3, 1){ coder = Coders.if_coder },
			new StdFunc("_and", 2, 1){ coder = Coders.and_coder },
			new StdFunc("_or", 2, 1){ coder = Coders.or_coder },
			new StdFunc("_exor", 2, 1){ coder = Coders.exor_coder },
			new StdFunc("_not", 1, 1){ coder = Coders.not_coder },
			new StdFunc("_notnot", 1, 1){ coder = Coders.notnot_coder },
			new StdFunc("_signot", 1, 1){ coder = Coders.signot_coder },
			new StdFunc("_signotnot", 1, 1){ coder = Coders.signotnot_coder },
			new StdFunc("_eq", 2, 1){ coder = Coders.eq_coder },
			new StdFunc("_ne", 2, 1){ coder = Coders.ne_coder },
			new StdFunc("_lt", 2, 1){ coder = Coders.lt_coder },
			new StdFunc("_le", 2, 1){ coder = Coders.le_coder },
			new StdFunc("_gt", 2, 1){ coder = Coders.gt_coder },
			new StdFunc("_ge", 2, 1){ coder = Coders.ge_coder },
			new StdFunc("mod", 9, 1){ coder = Coders.mod_coder },
			new StdFunc("shl_all", 2, 1){ coder = Coders.shl_all_coder },
			new StdFunc("shr_all", 2, 1){ coder = Coders.shr_all_coder },
			new StdFunc("shl_pos", 2, 1){ coder = Coders.shl_pos_coder },
			new StdFunc("shr_pos", 2, 1){ coder = Coders.shr_pos_coder },
			new StdFunc("shl_neg", 2, 1){ coder = Coders.shl_neg_coder },
			new StdFunc("shr_neg", 2, 1){ coder = Coders.shr_neg_coder },
			new StdFunc("toint2", 1, 1){ coder = Coders.toint2_coder },
			new StdFunc("link_mul", 2, 1){ coder = Coders.link_mul_coder },
			new StdFunc("norm_us", 1, 1){ coder = Coders.norm_us_coder },
			new StdFunc("div2", 2, 2){ coder = Coders.div2_coder },
			new StdFunc("sqrt", 1, 1){ coder = Coders.sqrt_coder },
			new StdFunc("sqrt2", 2, 1){ coder = Coders.sqrt2_coder },
			new StdFunc("toctn", 1, 1){ coder = Coders.toctn_coder },
			new StdFunc("tounc", 1, 1){ coder = Coders.tounc_coder },
			new StdFunc("toint", 1, 1){ coder = Coders.toint_coder },
			new StdFunc("nan", 1, 1){ coder = Coders.nan_coder },
			new StdFunc("of", 1, 1){ coder = Coders.of_coder },
			new StdFunc("uf", 1, 1){ coder = Coders.uf_coder },
			new StdFunc("clip", 1, 1){ coder = Coders.clip_coder },
			new StdFunc("reduce", 1, 1){ coder = Coders.reduce_coder },
			new StdFunc("reduce2", 2, 1){ coder = Coders.reduce2_coder },
			new StdFunc("tofix", 2, 1){ coder = Coders.tofix_coder },
			new StdFunc("fullfix", 1, 1){ coder = Coders.fullfix_coder },
			new StdFunc("power2", 2, 5){ coder = Coders.power2_coder },
			new StdFunc("norm", 2, 1){ coder = Coders.norm_coder },
		};

		//--------------------------------------------------------------
		static public int classify_token(string str)
		{
			// Returns 0 for an exact operator or punctuation match, 1 for an identifier, 2 for a
			// numeric constant and 3 for anything else. Keywords are tested first, and names
			// cannot start with a digit, so a string never matches both regexes. For example, "x1"
			// gives 1, "-3.5e2" gives 2 and "1x" gives 3.
			string[] keyword = null;
			Regex reg_cnst;
			Regex reg_name;

			reg_name = null;
			reg_cnst = null;
			keyword = new string[18];
			keyword[ 0] = "*";
			keyword[ 1] = "/";
			keyword[ 2] = "+";
			keyword[ 3] = "-";
			keyword[ 4] = "&";
			keyword[ 5] = "|";
			keyword[ 6] = "!";
			keyword[ 7] = "<";
			keyword[ 8] = "<=";
			keyword[ 9] = ">";
			keyword[10] = ">=";
			keyword[11] = "==";
			keyword[12] = "!=";
			keyword[13] = "?";
			keyword[14] = ":";
			keyword[15] = "(";
			keyword[16] = ")";
			keyword[17] = ",";

			for(int i=0; i<keyword.Length; i++){
				if(str == keyword[i]){ return 0; } 
			}

			reg_name = new Regex("^[a-zA-Z_]+[a-zA-Z0-9_]*$");
			// Optional sign, digits, optional fraction, and an optional exponent introduced by e,
			// E, d, D, b or B, then an optional trailing e or E; "12." and "1b3" both match.
			reg_cnst = new Regex("^[\\-\\+]?[0-9]+(\\.[0-9]*)?([eEdDbB][\\+\\-]?[0-9]+)?[eE]?$");
			if(reg_name.IsMatch(str)){ return 1; } 
			if(reg_cnst.IsMatch(str)){ return 2; } 

			return 3;
		}

		static public bool is_unary(string str)
		{
			string[] str_list = null;

			str_list = new string[6];
			str_list[0] = "-";
			str_list[1] = "+";
			str_list[2] = "!";
			str_list[3] = "!!";
			str_list[4] = "-!";
			str_list[5] = "-!!";

			for(int i=0; i<str_list.Length; i++){
				if(str == str_list[i]){ return true; }
			}

			return false;
		}

		static public long str2ll(string str)
		{
			// Any parse failure, null or overflow yields 0, so bad input cannot be told apart from
			// a literal zero; the two helpers below behave the same way.
			try{ return long.Parse(str); } 
			catch(Exception){ return 0; }
		}

		static public int str2int(string str)
		{
			try{ return int.Parse(str); } 
			catch(Exception){ return 0; }
		}

		static public double str2f(string str)
		{
			try{ return double.Parse(str); } 
			catch(Exception){ return 0; }
		}
		static public void reset_module_id()
		{
			if( module_id_list != null ){ module_id_list.Clear(); }
		}

		/// <summary>
		/// Linear scan for the lowest free slot, which is marked taken and returned; with none free
		/// a new slot is appended. A fresh or cleared list therefore yields 0, 1, 2 and so on, and
		/// reset_module_id restarts the numbering at 0.
		/// </summary>
		static public int unique_module_id()
		{
			if( module_id_list == null ){
				module_id_list = new List<bool>();
			}

			for( int i=0; i<module_id_list.Count; i++ ){
				if( ! module_id_list[i] ){
					module_id_list[i] = true;

					return i;
				}
			}

			module_id_list.Add(true);

			return module_id_list.Count-1;
		}

		static public int unique_func_id()
		{
			if( func_id_list == null ){
				func_id_list = new List<bool>();
			}

			for( int i=0; i<func_id_list.Count; i++ ){
				if( ! func_id_list[i] ){
					func_id_list[i] = true;

					return i;
				}
			}

			func_id_list.Add(true);

			return func_id_list.Count-1;
		}

		//--------------------------------------------------------------
		static public long pow(int _base, int exp)
		{
			long z = 1;
			for( int i=0; i<exp; i++ ){
				z = z*_base;
			}
			return z;
		}

		static public ulong conv_su(long val)
		{
			return (ulong)val;
		}

		static public long ex_val(long val, int ex_right, Module module)
		{
			long res;
			double fres;

			if(ex_right<0){
				// Shifts right by -ex_right: the low bits are cleared, so the division is exact
				// and rounds toward minus infinity like an arithmetic shift. For example, 13 with
				// -2 masks to 12 and gives 3, while -13 masks to -16 and gives -4, not -3.
				val = val & (~((long)(exp2(-ex_right)-1)));
				if(exp2(-ex_right) != 0)
					return val/exp2(-ex_right);
				else
					return val;
			}
			else{
				res = val*exp2(ex_right);
				// The same product is computed in double. If it differs from the long result by
				// more than 10%, the long multiply has overflowed and an error is recorded at
				// module.ln. A zero result returns early, which also avoids dividing by zero.
				fres = val*fexp2(ex_right);
				if(res==0){ return res; }
				if(Math.Abs(1.0-(fres)/(double)res)>0.1){ module.errors.Add(module.ln, string.Format("long long range over: {0} << {1} ", val, ex_right)); }
				return res; 
			}
		}

		/// <summary>
		/// Same overflow check as ex_val for a plain product. It is skipped when module is null or
		/// the product is zero, and the wrapped long result is returned either way.
		/// </summary>
		static public long mul_val(long in1, long in2, Module module)
		{
			long res;
			double fres;

			res = in1*in2;
			fres = (double)in1*(double)in2;
			if(module != null){
				if(res!=0){
					if(Math.Abs(1.0-(double)fres/(double)res)>0.1){ module.errors.Add(module.ln, string.Format("long long range over: {0} * {1} ", in1, in2)); }
				} 
			} 
			return res; 
		}

		/// <summary>
		/// Strips trailing zero bits by halving and tests whether magnitude 1 remains. 12 becomes 3
		/// and gives false; -8 reaches -1 and gives true, so negative powers of two count. Zero is
		/// rejected first, since halving it would loop forever.
		/// </summary>
		static public bool is_pow2(long ax)
		{
			if(ax==0){ return false; }
			while((ax&1)==0){ ax = ax/2; }
			if(Math.Abs(ax)==1){ return true; }
			return false;
		}

		/// <summary>
		/// Floor of log2 of the magnitude, found by scaling it into [1, 2) and counting the steps.
		/// 5 gives 2 (5 to 2.5 to 1.25), and 0.3 gives -2 (0.3 to 0.6 to 1.2); zero returns 0.
		/// </summary>
		static public int flog2(double sx)
		{
			int cnt;
			double ax;
			ax = Math.Abs(sx);
			if(ax == 0){ return 0; }
			cnt = 0;
			while(ax<1.0){
				cnt=cnt-1;
				ax=ax*2.0;
			}
			while(ax>=2.0){
				cnt=cnt+1;
				ax=ax/2.0;
			}
			return cnt;
		}

		/// <summary>
		/// Counts the bits needed for the magnitude rather than a logarithm: 1 gives 1, 3 gives 2,
		/// 4 gives 3, 255 gives 8 and 256 gives 9. width relies on this count.
		/// </summary>
		static public int log2(long xx)
		{
			if( xx == 0 ){ return 0; }

			long v = xx;
			if(v<0){ v = -v; }
			int ret = 1;
			while( v > 1 ){ v = v/2; ret++; }
			return ret;
		}

		/// <summary>
		/// Repeated doubling; x of zero or below gives 1. Any exception is logged to list with the
		/// argument and msg, and int.MaxValue is returned.
		/// </summary>
		static public long exp2(long x, string msg, IndentedList list)
		{
			try{
				long ret = 1;
				for( long i=0; i<x; i++ ){ ret *= 2; }
				return ret;
			}
			catch(Exception e){
				list.Add(string.Format("*** error(exp2): {0}\r\n    argument({1}), info({2})", e, x, msg) );
				return int.MaxValue;
			}
		}

		static public long exp2(long x)
		{
			long ret = 1;
			for( long i=0; i<x; i++ ){ ret *= 2; }
			return ret;
		}

		/// <summary>
		/// Negative exponents halve instead of doubling, so fexp2(-3) is 0.125 and fexp2(0) is 1.
		/// </summary>
		static public double fexp2(long x, string msg, IndentedList list)
		{
			double ret = 1;
			try{
				if ( x > 0 ){
					for( long i=0; i<x; i++ ){ ret *= 2; }
				}
				else if ( x < 0 ){
					for( long i=0; i<-x; i++ ){ ret /= 2; }
				}
				return ret;
			}
			catch(Exception e){
				list.Add(string.Format("*** error(fexp2): {0}\r\n    argument({1}), info({2})", e, x, msg) );
				return int.MaxValue;
			}
		}

		static public double fexp2(long x)
		{
			double ret = 1;
			if ( x > 0 ){
				for( long i=0; i<x; i++ ){ ret *= 2; }
			}
			else if ( x < 0 ){
				for( long i=0; i<-x; i++ ){ ret /= 2; }
			}
			return ret;
		}

		/// <summary>
		/// Largest signed value in i bits (i=8 gives 127); sigmin gives -128 and unsmax gives 255
		/// for the same width. Widths of zero or below give 0.
		/// </summary>
		static public long sigmax(int i)
		{
			if(i<=0){ return 0; }
			return exp2((long)(i-1))-1;
		}

		static public long sigmin(int i)
		{
			if(i<=0){ return 0; }
			return -exp2((long)(i-1));
		}

		static public long unsmax(int i)
		{
			if(i<=0){ return 0; }
			return exp2((long)i)-1;
		}

		static public string space_str(int n)
		{
			string str = null;

			str = "";
			for(int i=0; i<n; i++){
				// Two spaces per indentation level.
				str += "  ";
			}

			return str;
		}

		static public string vect_str(Wire wire, int msb, int lsb)
		{
			// A range covering the whole wire, [width-1:0], yields an empty string so the bare
			// name is printed.
			if( lsb==0 && msb==(wire.width-1) ){ return ""; }
			return vect_str(msb, lsb); 

		}

		static public string vect_str(int msb, int lsb)
		{
			// A single bit prints as [3], a range as [7:0].
			if(msb==lsb){ return string.Format("[{0}]",msb); }
			return string.Format("[{0}:{1}]",msb,lsb); 
		}

		static public string vect_str(int width)
		{
			// Width 8 gives [7:0], width 1 gives nothing, 0 marks a constant, and a negative width
			// such as -3 gives [0:-4].
			if(width < 0){ return string.Format("[0:{0}]", width-1); }
			if(width == 0){ return "(const)";    } 
			if(width > 1){ return string.Format("[{0}:0]", width-1); }
			else	     { return "";     } 
		}

		/// <summary>
		/// Builds a Verilog-style sized decimal literal with the minus sign outside, so the
		/// magnitude is always printed. The size is the larger of width and the bits of the
		/// magnitude plus a sign bit when sd. For example, -5 with width 2 and sd gives "-4'sd5",
		/// and 5 with width 8 unsigned gives "8'd5".
		/// </summary>
		static public string value_str(long value, int width, bool sd)
		{
			if( value < 0 ){ 
				return string.Format(
					"-{0}'{1}{2}", 
					Math.Max(width,Uty.width(0, -value) + ( sd ? 1 : 0 )), 
					sd ? "sd" : "d",
					-value
				); 
			}
			return string.Format(
				"{0}'{1}{2}", 
				Math.Max(width,Uty.width(0,  value) + ( sd ? 1 : 0 )), 
				sd ? "sd" : "d",
				value
			); 
		}

		static public bool sd(long minimum, long maximum)
		{
			// A range is signed exactly when its minimum is negative.
			if(minimum < 0){ return true; }
			return false;
		}

		static public bool sd(Wire wire)
		{
			if(wire == null){ return false; }
			return sd(wire.minimum, wire.maximum);
		}

		/// <summary>
		/// Unsigned ranges need the bits of maximum. Signed ranges need the bits of the larger of
		/// -minimum-1 and maximum, plus a sign bit. For example, [-128,127] gives 7+1=8, [-129,0]
		/// gives 8+1=9, and [0,255] gives 8.
		/// </summary>
		static public int width(long minimum, long maximum)
		{
			if(minimum >= 0){ return log2(maximum); }
			return log2(Math.Max(-minimum-1,maximum))+1;
		}

		static public int width(Wire wire)
		{
			// A null wire has width 0, just as sd reports it unsigned.
			if(wire == null){ return 0; } 
			return width(wire.minimum, wire.maximum);
		}

		/// <summary>
		/// Inverse of width: the largest and smallest values that fit in width bits under the
		/// chosen signedness; the unsigned minimum is 0.
		/// </summary>
		static public long max_value(int width, bool sd)
		{ 
			if( sd ){ return sigmax(width); }
			return unsmax(width);
		}

		static public long min_value(int width, bool sd)
		{ 
			if( sd ){ return sigmin(width); }
			return 0;
		}

	}
}
