using System;

namespace BELVIFEN{
	public static class Module1{

		// tab stop width used when tabs are expanded to spaces
		public const int cb = 4;
		public const int bp = cb;

		// counter of the extra clocks the checker runs after the last test vector
		static public int bz;

		static public double pow(double x, double y)
		{
			return Math.Pow(x, y);
		}

		static public long mask(int width)
		{
			return Uty.unsmax(width);
		}

		// finds s >= 1 with unit << s == rest and keeps it in p.s_cnt
		static public bool bingo(long rest, long unit, Parts p, IndentedList list)
		{
			if( unit <= 0 ){ return false; }
			for( int s=1; s<63 && (unit << s) <= rest && (unit << s) > 0; s++ ){
				if( (unit << s) == rest ){
					p.s_cnt = s;
					return true;
				}
			}
			return false;
		}

		static public string make_body_str(Wire wire, int st_left, int st_right)
		{
			return wire.name + Uty.vect_str(wire, wire.width - 1 - st_left, st_right);
		}

		// lin holds "/*"; returns what follows the closing "*/", reading on through source
		// (idx moves to the line that closes the comment)
		static public string decom1(string lin, string[] source, ref int idx)
		{
			int end = lin.IndexOf("*/", lin.IndexOf("/*") + 2);
			while( end < 0 ){
				if( idx + 1 >= source.Length ){ return ""; }
				lin = source[++idx];
				end = lin.IndexOf("*/");
			}
			return lin.Substring(end + 2);
		}

		static public unsafe string decom1(string lin, string[] source, int* idx)
		{
			return decom1(lin, source, ref *idx);
		}

		static public string bar_str(int n)
		{
			return n > 0 ? new string('-', n) : "";
		}

		// text of the func view: the ports of func, then each of its funcs as
		// "( outlinks ) = name( inlinks )"; a procedure's func follows one level deeper
		static public string list_func(Func func, int level)
		{
			string targ;

			targ = string.Format("{0}func({1}): id({2})\r\n{0}", Uty.space_str(level), func.name, func.id);
			targ += "   inports: ";
			foreach( Port port in func.inports ){ targ += port.name + " "; }
			targ += string.Format("\r\n{0}  outports: ", Uty.space_str(level));
			foreach( Port port in func.outports ){ targ += port.name + " "; }
			targ += "\r\n";
			foreach( Func f in func.funcs ){
				targ += Uty.space_str(level) + "( ";
				foreach( Port port in f.outports ){ targ += ( port.link == null ? "null" : port.link.name ) + " "; }
				targ += ") = " + f.name + "( ";
				foreach( Port port in f.inports ){ targ += ( port.link == null ? "null" : port.link.name ) + " "; }
				targ += ")\r\n";
				if( f.funcs.Count != 0 ){ targ += list_func( f, level + 1 ); }
			}
			return targ;
		}
	}
}
