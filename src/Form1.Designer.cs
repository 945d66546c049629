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

        /// <summary>
        /// Dispose calls this before the base disposal.
        /// </summary>
        private void ew()
        {
            ReleaseComponents();
        }

        public Form1()
        {
            InitializeComponent();
            eiviron = new Eiviron();
            compile_errors = new Errors();
            coder_errors = new Errors();
            list = new IndentedList();
            compile_commons = new CompileCommons();
            compile_commons.eiviron = eiviron;
            dummy_module = new Module("top", null, list, eiviron, compile_errors, -1);
            coders = new Coders(eiviron);
            init();
            reset_view();
            erase_cm();
        }

        /// <summary>
        /// The menu, the button band and the progress bar fill the top 86 pixels; the message bar
        /// (panel2) and the split container with the error list and the views lie under them, as
        /// set_disp places them.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.fileFToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.newNToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openOToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.saveSToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.saveAsAToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exitXToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.runRToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.compileCToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.timingTToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.checkKToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.editEToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.cutXToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.copyCToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.pasteVToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.selectAllAToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.environEToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.helpHToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.mhToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.procPToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.verilogVToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.logLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.csvCToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.csvCToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.helpHToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.helpHToolStripMenuItem2 = new System.Windows.Forms.ToolStripMenuItem();
            this.versionVToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.lisenceLToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.informationIToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.panel1 = new System.Windows.Forms.Panel();
            this.button1 = new System.Windows.Forms.Button();
            this.button5 = new System.Windows.Forms.Button();
            this.button4 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.button3 = new System.Windows.Forms.Button();
            this.radioButton1 = new System.Windows.Forms.RadioButton();
            this.radioButton7 = new System.Windows.Forms.RadioButton();
            this.radioButton3 = new System.Windows.Forms.RadioButton();
            this.radioButton4 = new System.Windows.Forms.RadioButton();
            this.radioButton2 = new System.Windows.Forms.RadioButton();
            this.radioButton5 = new System.Windows.Forms.RadioButton();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.panel2 = new System.Windows.Forms.Panel();
            this.label3 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.button6 = new System.Windows.Forms.Button();
            this.button7 = new System.Windows.Forms.Button();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.listBox1 = new System.Windows.Forms.ListBox();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.dataGridView1 = new System.Windows.Forms.DataGridView();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.menuStrip1.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).BeginInit();
            this.SuspendLayout();
            //
            // menuStrip1
            //
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileFToolStripMenuItem,
            this.runRToolStripMenuItem,
            this.editEToolStripMenuItem,
            this.helpHToolStripMenuItem,
            this.helpHToolStripMenuItem1});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(984, 24);
            this.menuStrip1.TabIndex = 0;
            //
            // fileFToolStripMenuItem
            //
            this.fileFToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.newNToolStripMenuItem,
            this.openOToolStripMenuItem,
            this.saveSToolStripMenuItem,
            this.saveAsAToolStripMenuItem,
            this.exitXToolStripMenuItem});
            this.fileFToolStripMenuItem.Name = "fileFToolStripMenuItem";
            this.fileFToolStripMenuItem.Text = "File(&F)";
            this.newNToolStripMenuItem.Name = "newNToolStripMenuItem";
            this.newNToolStripMenuItem.Text = "New(&N)";
            this.newNToolStripMenuItem.Click += new System.EventHandler(this.newNToolStripMenuItem_Click);
            this.openOToolStripMenuItem.Name = "openOToolStripMenuItem";
            this.openOToolStripMenuItem.Text = "Open(&O)";
            this.openOToolStripMenuItem.Click += new System.EventHandler(this.openOToolStripMenuItem_Click);
            this.saveSToolStripMenuItem.Name = "saveSToolStripMenuItem";
            this.saveSToolStripMenuItem.Text = "Save(&S)";
            this.saveSToolStripMenuItem.Click += new System.EventHandler(this.saveSToolStripMenuItem_Click);
            this.saveAsAToolStripMenuItem.Name = "saveAsAToolStripMenuItem";
            this.saveAsAToolStripMenuItem.Text = "Save As(&A)";
            this.saveAsAToolStripMenuItem.Click += new System.EventHandler(this.saveAsAToolStripMenuItem_Click);
            this.exitXToolStripMenuItem.Name = "exitXToolStripMenuItem";
            this.exitXToolStripMenuItem.Text = "Exit(&X)";
            this.exitXToolStripMenuItem.Click += new System.EventHandler(this.exitXToolStripMenuItem_Click);
            //
            // runRToolStripMenuItem
            //
            this.runRToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.compileCToolStripMenuItem,
            this.timingTToolStripMenuItem,
            this.checkKToolStripMenuItem});
            this.runRToolStripMenuItem.Name = "runRToolStripMenuItem";
            this.runRToolStripMenuItem.Text = "Run(&R)";
            this.compileCToolStripMenuItem.Name = "compileCToolStripMenuItem";
            this.compileCToolStripMenuItem.Text = "Compile(&C)";
            this.compileCToolStripMenuItem.Click += new System.EventHandler(this.compileCToolStripMenuItem_Click);
            this.timingTToolStripMenuItem.Name = "timingTToolStripMenuItem";
            this.timingTToolStripMenuItem.Text = "Timing(&T)";
            this.timingTToolStripMenuItem.Click += new System.EventHandler(this.timingTToolStripMenuItem_Click);
            this.checkKToolStripMenuItem.Name = "checkKToolStripMenuItem";
            this.checkKToolStripMenuItem.Text = "Check(&K)";
            this.checkKToolStripMenuItem.Click += new System.EventHandler(this.checkKToolStripMenuItem_Click);
            //
            // editEToolStripMenuItem
            //
            this.editEToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cutXToolStripMenuItem,
            this.copyCToolStripMenuItem,
            this.pasteVToolStripMenuItem,
            this.selectAllAToolStripMenuItem,
            this.environEToolStripMenuItem});
            this.editEToolStripMenuItem.Name = "editEToolStripMenuItem";
            this.editEToolStripMenuItem.Text = "Edit(&E)";
            this.cutXToolStripMenuItem.Name = "cutXToolStripMenuItem";
            this.cutXToolStripMenuItem.Text = "Cut(&X)";
            this.cutXToolStripMenuItem.Click += new System.EventHandler(this.cutXToolStripMenuItem_Click);
            this.copyCToolStripMenuItem.Name = "copyCToolStripMenuItem";
            this.copyCToolStripMenuItem.Text = "Copy(&C)";
            this.copyCToolStripMenuItem.Click += new System.EventHandler(this.copyCToolStripMenuItem_Click);
            this.pasteVToolStripMenuItem.Name = "pasteVToolStripMenuItem";
            this.pasteVToolStripMenuItem.Text = "Paste(&V)";
            this.pasteVToolStripMenuItem.Click += new System.EventHandler(this.pasteVToolStripMenuItem_Click);
            this.selectAllAToolStripMenuItem.Name = "selectAllAToolStripMenuItem";
            this.selectAllAToolStripMenuItem.Text = "Select All(&A)";
            this.selectAllAToolStripMenuItem.Click += new System.EventHandler(this.selectAllAToolStripMenuItem_Click);
            this.environEToolStripMenuItem.Name = "environEToolStripMenuItem";
            this.environEToolStripMenuItem.Text = "Environment(&E)";
            this.environEToolStripMenuItem.Click += new System.EventHandler(this.environEToolStripMenuItem_Click);
            //
            // helpHToolStripMenuItem (the view menu)
            //
            this.helpHToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mhToolStripMenuItem,
            this.procPToolStripMenuItem,
            this.verilogVToolStripMenuItem,
            this.logLToolStripMenuItem,
            this.csvCToolStripMenuItem,
            this.csvCToolStripMenuItem1});
            this.helpHToolStripMenuItem.Name = "helpHToolStripMenuItem";
            this.helpHToolStripMenuItem.Text = "View(&H)";
            this.mhToolStripMenuItem.Name = "mhToolStripMenuItem";
            this.mhToolStripMenuItem.Text = "mhdl(&M)";
            this.mhToolStripMenuItem.Click += new System.EventHandler(this.mhToolStripMenuItem_Click);
            this.procPToolStripMenuItem.Name = "procPToolStripMenuItem";
            this.procPToolStripMenuItem.Text = "func(&P)";
            this.procPToolStripMenuItem.Click += new System.EventHandler(this.procPToolStripMenuItem_Click);
            this.verilogVToolStripMenuItem.Name = "verilogVToolStripMenuItem";
            this.verilogVToolStripMenuItem.Text = "node(&N)";
            this.verilogVToolStripMenuItem.Click += new System.EventHandler(this.verilogVToolStripMenuItem_Click);
            this.logLToolStripMenuItem.Name = "logLToolStripMenuItem";
            this.logLToolStripMenuItem.Text = "verilog(&V)";
            this.logLToolStripMenuItem.Click += new System.EventHandler(this.logLToolStripMenuItem_Click);
            this.csvCToolStripMenuItem.Name = "csvCToolStripMenuItem";
            this.csvCToolStripMenuItem.Text = "log(&L)";
            this.csvCToolStripMenuItem.Click += new System.EventHandler(this.csvCToolStripMenuItem_Click);
            this.csvCToolStripMenuItem1.Name = "csvCToolStripMenuItem1";
            this.csvCToolStripMenuItem1.Text = "csv(&C)";
            this.csvCToolStripMenuItem1.Click += new System.EventHandler(this.csvCToolStripMenuItem1_Click);
            //
            // helpHToolStripMenuItem1
            //
            this.helpHToolStripMenuItem1.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.helpHToolStripMenuItem2,
            this.versionVToolStripMenuItem,
            this.lisenceLToolStripMenuItem,
            this.informationIToolStripMenuItem});
            this.helpHToolStripMenuItem1.Name = "helpHToolStripMenuItem1";
            this.helpHToolStripMenuItem1.Text = "Help(&H)";
            this.helpHToolStripMenuItem2.Name = "helpHToolStripMenuItem2";
            this.helpHToolStripMenuItem2.Text = "Manual(&M)";
            this.helpHToolStripMenuItem2.Click += new System.EventHandler(this.helpHToolStripMenuItem2_Click);
            this.versionVToolStripMenuItem.Name = "versionVToolStripMenuItem";
            this.versionVToolStripMenuItem.Text = "Version(&V)";
            this.versionVToolStripMenuItem.Click += new System.EventHandler(this.versionVToolStripMenuItem_Click);
            this.lisenceLToolStripMenuItem.Name = "lisenceLToolStripMenuItem";
            this.lisenceLToolStripMenuItem.Text = "License(&L)";
            this.lisenceLToolStripMenuItem.Click += new System.EventHandler(this.lisenceLToolStripMenuItem_Click);
            this.informationIToolStripMenuItem.Name = "informationIToolStripMenuItem";
            this.informationIToolStripMenuItem.Text = "Information(&I)";
            this.informationIToolStripMenuItem.Click += new System.EventHandler(this.informationIToolStripMenuItem_Click);
            //
            // panel1
            //
            this.panel1.Controls.Add(this.button1);
            this.panel1.Controls.Add(this.button5);
            this.panel1.Controls.Add(this.button4);
            this.panel1.Controls.Add(this.button2);
            this.panel1.Controls.Add(this.button3);
            this.panel1.Controls.Add(this.radioButton1);
            this.panel1.Controls.Add(this.radioButton7);
            this.panel1.Controls.Add(this.radioButton3);
            this.panel1.Controls.Add(this.radioButton4);
            this.panel1.Controls.Add(this.radioButton2);
            this.panel1.Controls.Add(this.radioButton5);
            this.panel1.Location = new System.Drawing.Point(0, 24);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(968, 48);
            this.panel1.TabIndex = 1;
            this.button1.Location = new System.Drawing.Point(8, 12);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(75, 24);
            this.button1.Text = "Open";
            this.button1.Click += new System.EventHandler(this.button1_Click);
            this.button5.Location = new System.Drawing.Point(88, 12);
            this.button5.Name = "button5";
            this.button5.Size = new System.Drawing.Size(75, 24);
            this.button5.Text = "Compile";
            this.button5.Click += new System.EventHandler(this.button5_Click);
            this.button4.Location = new System.Drawing.Point(168, 12);
            this.button4.Name = "button4";
            this.button4.Size = new System.Drawing.Size(75, 24);
            this.button4.Text = "Timing";
            this.button4.Click += new System.EventHandler(this.button4_Click);
            this.button2.Location = new System.Drawing.Point(248, 12);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(75, 24);
            this.button2.Text = "Check";
            this.button2.Click += new System.EventHandler(this.button2_Click);
            this.button3.Location = new System.Drawing.Point(328, 12);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(75, 24);
            this.button3.Text = "Exit";
            this.button3.Click += new System.EventHandler(this.button3_Click);
            this.radioButton1.Location = new System.Drawing.Point(440, 14);
            this.radioButton1.Name = "radioButton1";
            this.radioButton1.Size = new System.Drawing.Size(60, 20);
            this.radioButton1.Text = "mhdl";
            this.radioButton1.CheckedChanged += new System.EventHandler(this.radioButton1_CheckedChanged);
            this.radioButton7.Location = new System.Drawing.Point(505, 14);
            this.radioButton7.Name = "radioButton7";
            this.radioButton7.Size = new System.Drawing.Size(60, 20);
            this.radioButton7.Text = "func";
            this.radioButton7.CheckedChanged += new System.EventHandler(this.radioButton7_CheckedChanged);
            this.radioButton3.Location = new System.Drawing.Point(570, 14);
            this.radioButton3.Name = "radioButton3";
            this.radioButton3.Size = new System.Drawing.Size(60, 20);
            this.radioButton3.Text = "node";
            this.radioButton3.CheckedChanged += new System.EventHandler(this.radioButton3_CheckedChanged);
            this.radioButton4.Location = new System.Drawing.Point(635, 14);
            this.radioButton4.Name = "radioButton4";
            this.radioButton4.Size = new System.Drawing.Size(60, 20);
            this.radioButton4.Text = "vlog";
            this.radioButton4.CheckedChanged += new System.EventHandler(this.radioButton4_CheckedChanged);
            this.radioButton2.Location = new System.Drawing.Point(700, 14);
            this.radioButton2.Name = "radioButton2";
            this.radioButton2.Size = new System.Drawing.Size(60, 20);
            this.radioButton2.Text = "csv";
            this.radioButton2.CheckedChanged += new System.EventHandler(this.radioButton2_CheckedChanged);
            this.radioButton5.Location = new System.Drawing.Point(765, 14);
            this.radioButton5.Name = "radioButton5";
            this.radioButton5.Size = new System.Drawing.Size(60, 20);
            this.radioButton5.Text = "log";
            this.radioButton5.CheckedChanged += new System.EventHandler(this.radioButton5_CheckedChanged);
            //
            // progressBar1
            //
            this.progressBar1.Location = new System.Drawing.Point(0, 74);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(968, 10);
            this.progressBar1.TabIndex = 2;
            //
            // panel2 (the message bar)
            //
            this.panel2.BackColor = System.Drawing.Color.LightYellow;
            this.panel2.Controls.Add(this.button6);
            this.panel2.Controls.Add(this.button7);
            this.panel2.Controls.Add(this.label3);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Location = new System.Drawing.Point(0, 86);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(968, 24);
            this.panel2.TabIndex = 3;
            this.panel2.Visible = false;
            this.panel2.Click += new System.EventHandler(this.panel2_Click);
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(760, 3);
            this.label3.Name = "label3";
            this.label3.Text = "notice:";
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(845, 1);
            this.label1.Name = "label1";
            this.label1.Text = "compiled";
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(985, 3);
            this.label2.Name = "label2";
            this.label2.Text = "(click to close)";
            this.label2.Click += new System.EventHandler(this.label2_Click);
            this.button6.BackColor = System.Drawing.Color.Aqua;
            this.button6.ForeColor = System.Drawing.Color.Blue;
            this.button6.Location = new System.Drawing.Point(760, 1);
            this.button6.Name = "button6";
            this.button6.Size = new System.Drawing.Size(95, 22);
            this.button6.Text = "news";
            this.button6.Click += new System.EventHandler(this.button6_Click);
            this.button6.MouseHover += new System.EventHandler(this.button6_MouseHover);
            this.button6.MouseLeave += new System.EventHandler(this.button6_MouseLeave);
            this.button7.BackColor = System.Drawing.Color.Aqua;
            this.button7.ForeColor = System.Drawing.Color.Blue;
            this.button7.Location = new System.Drawing.Point(860, 1);
            this.button7.Name = "button7";
            this.button7.Size = new System.Drawing.Size(95, 22);
            this.button7.Text = "more";
            this.button7.Click += new System.EventHandler(this.button7_Click);
            this.button7.MouseHover += new System.EventHandler(this.button7_MouseHover);
            this.button7.MouseLeave += new System.EventHandler(this.button7_MouseLeave);
            //
            // splitContainer1: the error list above, the text box and the grid below
            //
            this.splitContainer1.Location = new System.Drawing.Point(0, 86);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.splitContainer1.Panel1MinSize = 0;
            this.splitContainer1.Panel1.Controls.Add(this.listBox1);
            this.splitContainer1.Panel2.Controls.Add(this.textBox1);
            this.splitContainer1.Panel2.Controls.Add(this.dataGridView1);
            this.splitContainer1.Size = new System.Drawing.Size(968, 580);
            this.splitContainer1.SplitterDistance = 0;
            this.splitContainer1.TabIndex = 4;
            this.listBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listBox1.Name = "listBox1";
            this.listBox1.Visible = false;
            this.listBox1.SelectedIndexChanged += new System.EventHandler(this.listBox1_SelectedIndexChanged);
            this.listBox1.VisibleChanged += new System.EventHandler(this.listBox1_VisibleChanged);
            this.textBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.textBox1.Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 10F);
            this.textBox1.Multiline = true;
            this.textBox1.Name = "textBox1";
            this.textBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.textBox1.WordWrap = false;
            this.textBox1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textBox1_KeyDown);
            this.dataGridView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGridView1.Name = "dataGridView1";
            this.dataGridView1.ReadOnly = true;
            this.dataGridView1.Visible = false;
            //
            // timer1: moves the message bar's labels
            //
            this.timer1.Interval = 20;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick_1);
            //
            // Form1
            //
            this.ClientSize = new System.Drawing.Size(984, 700);
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.menuStrip1);
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "Form1";
            this.Text = "BELVIFEN";
            this.Resize += new System.EventHandler(this.Form1_Resize);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            this.splitContainer1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
