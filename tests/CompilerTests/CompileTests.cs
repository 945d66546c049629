using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BELVIFEN;
using Xunit;

// Form1 is a WinForms window; Mono's WinForms does not bear windows made on two threads at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CompilerTests
{
    // The Compile job behind the licence check: mhdl_text is set and compile1 runs, as
    // button5_Click does once the licence test has passed.
    public class CompileTests
    {
        static Form1 Compile(string source, bool use_logic_mul = false)
        {
            Form1 form = new Form1();
            form.Show();
            form.eiviron.use_logic_mul = use_logic_mul;  // as EivironEditor's OK sets it
            form.mhdl_text = source;
            form.compile1();
            return form;
        }

        // read as Open reads a file: each line ends in CRLF
        static string Example(string name)
        {
            string path = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, name);
            return string.Concat(File.ReadAllLines(path).Select(l => l + "\r\n"));
        }

        static string[] ErrorList(Form1 form)
        {
            ListBox box = (ListBox)typeof(Form1).GetField("listBox1", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
            return box.Items.Cast<object>().Select(o => o.ToString()).ToArray();
        }

        [Fact]
        public void Adder_GivesFuncNodeAndVerilogViews()
        {
            Form1 form = Compile(Example("adder.mhdl"));

            Assert.Empty(ErrorList(form));
            Assert.Contains("inports: a b", Form1.func_text);
            Assert.Contains("outports: s", Form1.func_text);
            Assert.Contains("( s ) = _add( a b )", Form1.func_text);
            Assert.Contains("s = {1'd0, a} + {1'd0, b}", form.node_text);
            Assert.Contains("input [7:0] a,", form.vlog_text);
            Assert.Contains("input [7:0] b,", form.vlog_text);
            Assert.Contains("output [8:0] s);", form.vlog_text);
            Assert.Contains("assign s = {1'd0, a} + {1'd0, b};", form.vlog_text);
        }

        [Fact]
        public void Call_CompilesProcedureIntoSubmodule()
        {
            Form1 form = Compile(Example("call.mhdl"));

            Assert.Empty(ErrorList(form));
            Assert.Matches(@"\tsq_\d+ u\d+\(\.v\(x\), \.sq\(_var0\)\);", form.vlog_text);
            Assert.Matches(@"module sq_\d+\(\r\n\tinput \[3:0\] v,", form.vlog_text);
            Assert.Contains("assign sq = v * v;", form.vlog_text);
        }

        [Fact]
        public void Recursion_IsReportedInErrorList()
        {
            Form1 form = Compile(Example("rec.mhdl"));

            Assert.Contains("line(4): f1 called recursivly", ErrorList(form));
            Assert.Equal("", form.vlog_text);
        }

        [Fact]
        public void CallWithWrongInputCount_IsReported()
        {
            Form1 form = Compile("#nonstop\r\n#inport x man(0,15,0)\r\n#inport y man(0,15,0)\r\n"
                + "z = sq(x, y)\r\nsq(v)\r\n    sq = v * v\r\n");

            Assert.Contains("line(3): number of inlinks(2) not match inports(1) of function(sq)", ErrorList(form));
            Assert.Equal("", form.vlog_text);
        }

        [Fact]
        public void ProcedureCalledTwice_IsNoRecursion()
        {
            Form1 form = Compile("#nonstop\r\n#inport x man(0,15,0)\r\n#inport y man(0,15,0)\r\n"
                + "z = sq(x) + sq(y)\r\nsq(v)\r\n    sq = v * v\r\n");

            Assert.Empty(ErrorList(form));
            Assert.Matches(@"\tsq_\d+ u\d+\(\.v\(x\), \.sq\(_var0\)\);", form.vlog_text);
            Assert.Matches(@"\tsq_\d+ u\d+\(\.v\(y\), \.sq\(_var1\)\);", form.vlog_text);
            Assert.Contains("assign z = {1'd0, _var0} + {1'd0, _var1};", form.vlog_text);
        }

        // a constant as factor (negative one, a power of two), as divisor, and under '!'
        [Fact]
        public void ConstantOperands_GiveProductQuotientAndNot()
        {
            Form1 form = Compile("#nonstop\r\n#inport a man(0,255,0)\r\np = a * -1\r\nq = a * 4\r\n");
            Assert.Contains("assign out = -{1'd0, in2};", form.vlog_text);
            Assert.Contains("assign out = {in2, 2'd0};", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,65535,0) e\r\nq = a / 100\r\n");
            Assert.Contains("input [15:0] a,", form.vlog_text);
            Assert.Contains("wire signed [17:0] out_nf =", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,15,0)\r\ny = a + !0.5\r\n");
            Assert.Contains("assign y = a;", form.vlog_text);
        }

        // inputs with an exponent or flags: a quotient, a difference of two overflowing inputs, a
        // comparison across exponents, and a shift by a one-bit signed count
        [Fact]
        public void ExponentAndFlagOperands_AreAlignedAndFlagged()
        {
            Form1 form = Compile("#nonstop\r\n#inport a man(0,255,0) e\r\n#inport b man(1,255,0) e\r\nq = a / b\r\n");
            Assert.Contains("q_sft_chk = n_cb0 - d_ecb0;", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,255,0) of\r\n#inport b man(0,255,0) of\r\nz = a - b\r\n");
            Assert.Contains("wire  tmp0 = in1_of & in2_of;", form.vlog_text);
            Assert.Contains("assign out_nan = tmp0;", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,255,0) exp(0,0,2) e\r\n#inport b man(0,255,0)\r\nz = a < b ? 1 : 0\r\n");
            Assert.Contains("wire signed [8:0] tmp0 = {1'd0, in1} - {3'd0, in2[7:2]};", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,255,0)\r\n#inport c man(-1,0,0)\r\nz = shr_all(a, c)\r\n");
            Assert.Contains("wire [8:0] _var0 = c ? {a, 1'd0} : {1'd0, a};", form.vlog_text);
        }

        // a minus before a negated operand adds it, a plus subtracts it
        [Fact]
        public void NegatedOperand_FlipsTheSign()
        {
            Assert.Contains("assign z = {1'd0, a} + {1'd0, b};", Compile("#nonstop\r\n#inport a man(0,255,0)\r\n#inport b man(0,255,0)\r\nz = a - -b\r\n").vlog_text);
            Assert.Contains("assign z = {1'd0, a} - {1'd0, b};", Compile("#nonstop\r\n#inport a man(0,255,0)\r\n#inport b man(0,255,0)\r\nz = a + -b\r\n").vlog_text);
        }

        // clip of an underflowing input, reduce2 by a count of 2, a power of 1.25 (the fourth
        // root), and an if on a condition that may be NaN, whose exponent is chosen in _if
        [Fact]
        public void StandardFunctionsAndNanIf_FollowTheirOperands()
        {
            Form1 form = Compile("#nonstop\r\n#inport a man(0,255,0) uf\r\nz = clip(a)\r\n");
            Assert.Contains("wire [7:0] _var0 = a_uf ? 8'd0 : a;", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,255,0)\r\nz = reduce2(a, 2)\r\n");
            Assert.Contains("const out z_exp(external: ext2_exp) = 2", form.vlog_text);

            form = Compile("#nonstop\r\n#inport a man(0,255,0)\r\nz = a ^ 1.25\r\n");
            Assert.Matches(@"_mul_\d+ u\d+\(\.in1\(in1\), \.in2\(rt_1\),", form.vlog_text);
            Assert.DoesNotContain("(rt_2)", form.vlog_text);

            form = new Form1();
            form.Show();
            form.eiviron.nan_result = Eiviron.NAN_PROPA;
            form.mhdl_text = "#nonstop\r\n#inport c man(0,1,0) nan\r\n#inport a man(0,255,0) exp(0,3,0) e\r\n#inport b man(0,255,0) exp(0,3,0) e\r\nz = c ? a : b\r\n";
            form.compile1();
            Assert.Matches(@"module _if_\d+\((.|\n)*assign out_exp = t_cond \? in1_exp : in2_exp;", form.vlog_text);
            Assert.DoesNotContain("wire [1:0] out_exp", form.vlog_text);
        }

        [Fact]
        public void SquareOfIntegerInput_GivesProduct()
        {
            Form1 form = Compile("#nonstop\r\n#inport a man(0,255,0)\r\np = a ^ 2\r\n");

            Assert.Empty(ErrorList(form));
            Assert.Contains("input [7:0] a,", form.vlog_text);
            Assert.Contains("output [15:0] p);", form.vlog_text);
            Assert.Contains("assign out = in1 * in1;", form.vlog_text);
        }

        // with the logic multiplier chosen, a product of two factors is a _mull node too
        [Fact]
        public void LogicMultiplySetting_HoldsForTwoFactors()
        {
            Form1 form = Compile("#nonstop\r\n#inport a man(0,255,0)\r\n#inport b man(0,255,0)\r\nz = a * b\r\n", true);

            Assert.Contains("( z ) = _mull( a b )", Form1.func_text);
            Assert.Contains("_mull_1 u1(.in1(a), .in2(b), .out(z));", form.vlog_text);
        }

        // Mono's text box ends a typed line with "\n" alone
        [Fact]
        public void TypedSourceWithBareNewlines_CompilesAsOpened()
        {
            string opened = Compile(Example("adder.mhdl")).vlog_text;
            Form1 form = Compile(Example("adder.mhdl").Replace("\r\n", "\n"));

            Assert.Empty(ErrorList(form));
            Assert.Equal(opened, form.vlog_text);
        }
    }
}
