using BELVIFEN;
using Xunit;

namespace CompilerTests
{
    public class CoreTests
    {
        // The checker's concat takes the low width bits of the right operand, as Verilog's
        // {a, b[3]} does, also when that bit is the sign bit of a signed wire.
        [Fact]
        public void EvalNode_ConcatWithSignBit_TakesBitUnsigned()
        {
            IndentedList list = new IndentedList();
            Module m = new Module("top", null, list, new Eiviron(), new Errors(), -1);
            Wire a = new Wire("a", true, 0, 3, 0, m);
            Wire b = new Wire("b", true, -8, 7, 0, m);
            Wire o = new Wire("o", true, m);
            a.let_value(2);
            b.let_value(-8);
            m.make_shiftin_sgn(o, a, b, false, false);

            Assert.Equal("{a, b[3]}", m.nodes[0].eq_str());
            Assert.Equal(5, new Form1().eval_node(m.nodes[0], list, null));
        }
    }
}
