/*
 * Compiles MHDL source in a shown Form1, then invokes the private Timing (button4_Click) and Check
 * (button2_Click) handlers by reflection, with the static licence flags set to true for the call.
 * While a handler runs, a WinForms timer closes each other visible window and records its title
 * and message. The assertions then read the form's vlog_text and node_text, the CSV file written
 * under top_name, and the grid. Run sets agreed and license_checked and clears them in its finally
 * block, because these statics persist across tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BELVIFEN;
using Xunit;

namespace CompilerTests
{
    // Timing and Check after Compile, behind the licence check: the state a passed check leaves
    // is set, and the jobs run through their buttons' handlers.
    public class TimingCheckTests
    {
        /// <summary>
        /// NonPublic is included so that private handlers and private fields such as msgbox_text
        /// can be reached.
        /// </summary>
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        static Form1 Compiled(string source)
        {
            Form1 form = new Form1();
            form.Show();
            // The expiry is set to one day after now, so it lies in the future while the test
            // runs.
            form.expire_date = DateTime.Now.AddDays(1);
            form.mhdl_text = source;
            form.compile1();
            return form;
        }

        /// <summary>
        /// Path is resolved against the test output folder; each line is rejoined with CRLF
        /// whatever ending the file has on disk.
        /// </summary>
        static string Example(string name)
        {
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name);
            return string.Concat(File.ReadAllLines(path).Select(l => l + "\r\n"));
        }

        // runs the handler behind the licence check; each window it opens is closed and its
        // title and text are returned
        static List<string> Run(Form1 form, string handler)
        {
            List<string> seen = new List<string>();
            // A Forms timer ticks on the UI thread's message loop, so it can fire while a window
            // opened by the handler is pumping messages inside Invoke.
            Timer timer = new Timer();
            timer.Interval = 100;
            timer.Tick += (s, e) =>
            {
                // ToList copies the matches first, because Close removes a form from OpenForms
                // while it is being enumerated; Form1 itself and hidden forms are skipped.
                foreach (Form w in Application.OpenForms.Cast<Form>().Where(w => !(w is Form1) && w.Visible).ToList())
                {
                    // A window without a msgbox_text field adds only its title, e.g. "checker: "
                    // followed by nothing.
                    FieldInfo text = w.GetType().GetField("msgbox_text", Any);
                    seen.Add(w.Text + ": " + (text == null ? "" : text.GetValue(w)));
                    w.Close();
                }
            };
            // Both flags are set before the timer starts, and the finally block clears them so
            // later tests see the licence refused again.
            Form1.agreed = true;
            Form1.license_checked = true;
            timer.Start();
            // Passes a null sender and EventArgs.Empty, matching the (object, EventArgs) handler
            // signature.
            try { typeof(Form1).GetMethod(handler, Any).Invoke(form, new object[] { null, EventArgs.Empty }); }
            finally { timer.Stop(); Form1.agreed = false; Form1.license_checked = false; }
            return seen;
        }

        [Fact]
        public void Timing_Pipe_InsertsRegistersOnAClock()
        {
            Form1 form = Compiled(Example("pipe.mhdl"));

            // An empty list means Timing opened no window.
            Assert.Empty(Run(form, "button4_Click"));

            Assert.Contains("\tinput clock,", form.vlog_text);
            Assert.Matches(@"\treg \[\d+:0\] \w+;", form.vlog_text);
            Assert.Contains("always@(posedge clock) begin", form.vlog_text);
            Assert.StartsWith("after timing\r\n", form.node_text);
            form.Close();
        }

        // a constant operand (3 * y) has no wire; timing passes over it
        [Fact]
        public void Timing_ConstantOperand_IsSkipped()
        {
            Form1 form = Compiled(Example("call.mhdl"));

            Assert.Empty(Run(form, "button4_Click"));

            // The annotation after z's port is compared literally, as Timing writes it.
            Assert.Contains("output [8:0] z);\t// (1~271)+0 @(0, 3)", form.vlog_text);
            form.Close();
        }

        [Fact]
        public void Check_Adder_WritesEachVectorAndSumToCsvAndGrid()
        {
            Form1 form = Compiled(Example("adder.mhdl"));
            // Check writes its output to top_name + ".csv", so a temp path keeps it out of the
            // test folder.
            form.top_name = Path.Combine(Path.GetTempPath(), "adder_check");

            Assert.Empty(Run(form, "button2_Click"));

            string[] csv = File.ReadAllLines(form.top_name + ".csv");
            // The header row has one column per port, each written with "+0".
            Assert.Equal("a+0, b+0, s+0, ", csv[0]);
            Assert.True(csv.Length > 100);
            foreach (string row in csv.Skip(1))
            {
                // Trailing ", " is trimmed before splitting; e.g. "3, 4, 7, " gives 3, 4 and 7,
                // and the adder requires s = a + b.
                long[] v = row.TrimEnd(',', ' ').Split(',').Select(long.Parse).ToArray();
                Assert.Equal(v[0] + v[1], v[2]);
            }
            DataGridView grid = (DataGridView)typeof(Form1).GetField("dataGridView1", Any).GetValue(form);
            Assert.True(grid.Visible);
            // The grid must hold the same rows as the CSV, header included; the empty new-row line
            // is excluded and each row's cells are joined with ", " to compare.
            Assert.Equal(csv.Select(l => l.TrimEnd(',', ' ')),
                grid.Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow)
                    .Select(r => string.Join(", ", r.Cells.Cast<DataGridViewCell>().Select(c => c.Value))));
            form.Close();
        }

        [Fact]
        public void Check_WithoutInputs_SaysNoTestVectors()
        {
            // "y = 3" declares no inport, so Check has nothing to vary.
            Form1 form = Compiled("#nonstop\r\ny = 3\r\n");
            form.top_name = Path.Combine(Path.GetTempPath(), "noinput_check");

            // Exactly one window opens, with title "checker" and text "no test vectors".
            Assert.Equal(new[] { "checker: no test vectors" }, Run(form, "button2_Click"));
            form.Close();
        }
    }
}
