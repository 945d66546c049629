using System.Collections.Generic;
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

        // AND-NOT of constant true and a wire is the wire's inverse; with no second input it is
        // true; the overload that builds in another module does the same.
        [Fact]
        public void FlagList_AndNotOfConstantTrue_IsTheInverse()
        {
            IndentedList list = new IndentedList();
            Eiviron eiviron = new Eiviron();
            Module m = new Module("top", null, list, eiviron, new Errors(), -1);
            Wire t = new Wire("t", true, 0, 0, 1, m);
            Wire w = new Wire("w", true, 0, 1, 0, m);
            Wire v = new Wire("v", true, 0, 1, 0, m);

            FlagList flags = new FlagList(m, "f", list, eiviron);
            flags.add_and_not(t, w);
            Assert.Same(w, flags.unify().not);
            flags = new FlagList(m, "g", list, eiviron);
            flags.add_and_not(t, null);
            Assert.Same(t, flags.unify());
            flags = new FlagList(m, "h", list, eiviron);
            flags.add_and_not(m, t, v);
            Assert.Same(v, flags.unify().not);
        }

        // The checker's evaluator: a reduction AND reads its operand (5 = 101 over 3 bits is 0),
        // and a constant beyond 32 bits is reported.
        [Fact]
        public void TokenClass_ReductionReadsOperand_AndLongConstantIsReported()
        {
            IndentedList list = new IndentedList();
            Assert.Equal(0, new TokenClass(new List<string> { "c5l3" }, new List<ModWire>()).reduct("m&", list, null));
            Assert.Equal(1, new TokenClass(new List<string> { "c7l3" }, new List<ModWire>()).reduct("m&", list, null));
            Assert.DoesNotContain("error", list.report());

            new TokenClass(new List<string> { "c5000000000l40" }, new List<ModWire>()).eval_term(list, null);
            Assert.Contains("*** error(eval_const): const(5000000000) illegal", list.report());
        }
    }
}
