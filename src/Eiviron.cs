/*
 * Holds compiler tuning settings: delay figures, constant-multiply limits, NaN handling, noise
 * tolerance and checker options. The constructor sets the defaults, and read overwrites them from
 * a text file that holds one value per line in a fixed order.
 */
using System;
using System.Windows.Forms;
using System.IO;

namespace BELVIFEN {
	public class Eiviron {
		public double limit_delay;
		public double add_sub_delay;
		public bool use_logic_mul;
		public double mul_delay;
		public double if_delay;
		public double and_or_delay;
		public bool nan_wire;
		public int nan_result; //0:Error 1:Warning -1:Nothing		//◆v202
		public const int NAN_PROPA = 0, NAN_POSI = 1, NAN_FLAG = -1;	// nan_result: NaN propagates, counts as true, counts as false
		public int noise_bits;
		public bool ignore_noise;
		public long near_zero;
		public int const_mul_bits;
		public long const_mul_limit;
		public int checker_cases;
		public bool reduce_let;				//全てのリソースが生存期間が短い時はそのファンクションが使われたイベントの中でletブロックで囲む。
		public bool trans_max;				//測定結果の表示で最大遅延回路を抽出して情報をトランスファーパスに流す
		public Eiviron() {
			limit_delay = 4;
			add_sub_delay = 1;
			use_logic_mul = false;
			mul_delay = 1;
			if_delay = 1;
			and_or_delay = 1;
			nan_wire = true;
			// -1 is the NAN_FLAG value.
			nan_result = -1;		//nothing
			noise_bits = 0;
			near_zero = 1;
			const_mul_bits = 16;
			// The limit is 2 to the power const_mul_bits, 65536 with the default 16; read
			// recomputes it so the two stay in step.
			const_mul_limit = 1 << const_mul_bits;
			checker_cases = 512;
			reduce_let = false;
			trans_max = false;
		}
		/// <summary>
		/// Lines must follow exactly the order read here. A missing or empty line, or any other
		/// exception, is caught silently, so the fields read so far keep their new values and the
		/// rest keep their old ones.
		/// </summary>
		public void read(string file_name) {
			StreamReader s = null;
			string line = null;
			try {
				s = new System.IO.StreamReader(file_name);
				limit_delay = Uty.str2f(s.ReadLine());
				add_sub_delay = Uty.str2f(s.ReadLine());
				line = s.ReadLine();
				// Yes/no options are true only when the line starts with a lowercase 'y'; any
				// other first character gives false.
				if (line[0] == 'y') {
					use_logic_mul = true;
				} else {
					use_logic_mul = false;
				}
				mul_delay = Uty.str2f(s.ReadLine());
				const_mul_bits = Uty.str2int(s.ReadLine());
				const_mul_limit = Uty.exp2(const_mul_bits);
				and_or_delay = Uty.str2f(s.ReadLine());
				if_delay = Uty.str2f(s.ReadLine());
				noise_bits = Uty.str2int(s.ReadLine());
				// near_zero is derived from noise_bits, so the file cannot set it on its own.
				near_zero = Uty.exp2(noise_bits);
				line = s.ReadLine();
				if (line[0] == 'y') {
					nan_wire = true;
				} else {
					nan_wire = false;
				}
				line = s.ReadLine();
				nan_result = Uty.str2int(line);		//◆v202
				checker_cases = Uty.str2int(s.ReadLine());
				line = s.ReadLine();
				if (line[0] == 'y') {
					reduce_let = true;
				} else {
					reduce_let = false;
				}
				line = s.ReadLine();
				if (line[0] == 'y') {
					trans_max = true;
				} else {
					trans_max = false;
				}
			} catch (Exception) {
			}
		}
	}
}
