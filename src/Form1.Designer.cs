namespace BELVIFEN
{
    public partial class Form1 : System.Windows.Forms.Form
    {
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.ToolStripMenuItem csvCToolStripMenuItem1;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.ToolStripMenuItem versionVToolStripMenuItem;
        private System.Windows.Forms.Button button4;
        private System.Windows.Forms.ProgressBar progressBar1;
        private System.Windows.Forms.ToolStripMenuItem helpHToolStripMenuItem2;
        private System.Windows.Forms.ToolStripMenuItem helpHToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem lisenceLToolStripMenuItem;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.RadioButton radioButton2;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.RadioButton radioButton7;
        private System.Windows.Forms.Button button5;
        private System.Windows.Forms.RadioButton radioButton5;
        private System.Windows.Forms.RadioButton radioButton4;
        private System.Windows.Forms.RadioButton radioButton3;
        private System.Windows.Forms.RadioButton radioButton1;
        private System.Windows.Forms.ToolStripMenuItem csvCToolStripMenuItem;
        private System.Windows.Forms.TextBox textBox1;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem fileFToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem newNToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem openOToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveSToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveAsAToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem exitXToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem runRToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem compileCToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem timingTToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem checkKToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem editEToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem cutXToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem copyCToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem pasteVToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem selectAllAToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem environEToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpHToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem mhToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem procPToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem verilogVToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem logLToolStripMenuItem;
        private System.Windows.Forms.DataGridView dataGridView1;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.ListBox listBox1;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.ToolStripMenuItem informationIToolStripMenuItem;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button button6;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button button7;

        /// <summary>
        /// 必要なデザイナー変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public int top_pos;
        public int msg_height;
        public Agree agree;
        public static bool agreed;
        public static bool license_checked;
        public System.ValueType upload_date;
        public System.ValueType expire_date;
        public string top_name;
        public string mhdl_text;
        public static string func_text;
        public string node_text;
        public string vlog_text;
        public string log_text;
        public string disp_text;
        public bool mhdl_changed;
        public bool func_changed;
        public bool node_changed;
        public bool vlog_changed;
        public bool log_changed;
        public bool csv_changed;
        public CompileCommons compile_commons;
        public bool use_entry_editor;
        public Proc proc;
        public Func top_func;
        public Coders coders;
        public Eiviron eiviron;
        public Errors compile_errors;
        public Errors coder_errors;
        public IndentedList list;
        public EivironEditor eedit;
        public Module dummy_module;
        public double limit_logic_delay;
        public Wire start_wire;
        public Link link_x;
        public int pb_value;
        public bool disp_pb;
        public static int st_level;
        public static int unary_tbl_length;
        public static string[,] unary_tbl;
        public static Ope[] ope_tbl;
        public static int max_ope_level;
        public static int min_ope_level;
        public System.IO.StreamWriter chkfile;
        public System.Collections.Generic.List<Wire> test_vectors;
        public System.Collections.Generic.List<Wire> test_results;
        public static int[] logo;
        public static string asc;
        public static string letters;
        public static byte[,] mask;
        public static byte[,] seq;

        private void ReleaseComponents()
        {
            if (components != null)
                components.Dispose();
        }
    }
}
