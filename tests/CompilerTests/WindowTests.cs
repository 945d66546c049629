/*
 * Drives a shown Form1 through its private menu and button handlers, reached by reflection, and
 * reads its private controls with Field. Answer runs an action while a WinForms timer hands each
 * newly visible non-main window, once, to a callback that presses a button, sets DialogResult or
 * closes it; the titles are returned for the assertions. Several tests set static members such as
 * Form1.agreed and Form1.func_text, and the assembly disables parallel runs, so they share this
 * state in sequence. Most tests close the form at the end, so the next test finds no leftover
 * windows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BELVIFEN;
using Xunit;

namespace CompilerTests
{
    // The jobs of the main window, driven through its own handlers.
    public class WindowTests
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        /// <summary>
        /// Looks the field up on the runtime type; if no field has that name, GetField yields null
        /// and GetValue throws NullReferenceException.
        /// </summary>
        static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, Any).GetValue(o);
        }

        static void Call(Form1 form, string handler)
        {
            typeof(Form1).GetMethod(handler, Any).Invoke(form, new object[] { null, EventArgs.Empty });
        }

        /// <summary>
        /// The form is shown so that Visible reflects each control's own state, since a control on
        /// an unshown form reports false.
        /// </summary>
        static Form1 Start()
        {
            Form1 form = new Form1();
            form.Show();
            return form;
        }

        // Runs act while a timer hands each other window that opens to answer; returns their
        // titles.
        static List<string> Answer(Action act, Action<Form> answer)
        {
            List<string> seen = new List<string>();
            // done records windows already answered, so a window that stays open across several
            // ticks is handed to answer only once.
            List<Form> done = new List<Form>();
            Timer timer = new Timer();
            timer.Interval = 100;
            timer.Tick += (s, e) =>
            {
                foreach (Form w in Application.OpenForms.Cast<Form>().Where(w => !(w is Form1) && w.Visible && !done.Contains(w)).ToList())
                {
                    done.Add(w);
                    seen.Add(w.Text);
                    // answer runs on the UI thread inside the tick, so it may touch the window's
                    // controls directly.
                    answer(w);
                }
            };
            timer.Start();
            try { act(); }
            finally { timer.Stop(); timer.Dispose(); }
            return seen;
        }

        static void Press(Form w, string text)
        {
            // First throws if no button has exactly this text, so a renamed button fails the test.
            w.Controls.OfType<Button>().First(b => b.Text == text).PerformClick();
        }

        [Fact]
        public void Start_OpensWindowWithMenusAndViews()
        {
            Form1 form = Start();

            Assert.Equal(5, Field<MenuStrip>(form, "menuStrip1").Items.Count);
            Assert.True(Field<Button>(form, "button1").Enabled);
            Assert.False(Field<Button>(form, "button5").Enabled);
            Assert.False(Field<Panel>(form, "panel2").Visible);
            // 86 is the split container's top while the message bar (panel2) is hidden;
            // MessageBar_ClickClosesIt shows it moving to 110.
            Assert.Equal(86, Field<SplitContainer>(form, "splitContainer1").Top);
            Assert.True(Field<TextBox>(form, "textBox1").Visible);
            form.Close();
        }

        [Theory]
        [InlineData("newNToolStripMenuItem_Click")]
        [InlineData("openOToolStripMenuItem_Click")]
        [InlineData("saveSToolStripMenuItem_Click")]
        [InlineData("saveAsAToolStripMenuItem_Click")]
        [InlineData("compileCToolStripMenuItem_Click")]
        [InlineData("timingTToolStripMenuItem_Click")]
        [InlineData("checkKToolStripMenuItem_Click")]
        public void LicensedJob_IsRefusedAndDoesNotRun(string handler)
        {
            Form1 form = Start();
            // Sentinel texts let the test prove that the refused job left both views untouched.
            form.mhdl_text = "s = a + b\r\n";
            form.node_text = "node";

            List<string> seen = Answer(() => Call(form, handler), w => w.DialogResult = DialogResult.OK);

            // Exactly one window, the licence dialog, opens; it is answered with OK.
            Assert.Equal(new[] { "license" }, seen);
            Assert.Equal("s = a + b\r\n", form.mhdl_text);
            Assert.Equal("node", form.node_text);
            form.Close();
        }

        [Fact]
        public void LicenseDialog_SetsAgreed_WhichAloneDoesNotPassTheCheck()
        {
            Form1 form = Start();
            try
            {
                Answer(() => Call(form, "lisenceLToolStripMenuItem_Click"), w => Press(w, "Agree"));

                Assert.True(Form1.agreed);
                // Agreeing in the dialog sets agreed, yet license_test(true) still returns false.
                Assert.False(form.license_test(true));
            }
            finally
            {
                // agreed is static, so it is cleared even if an assertion fails.
                Form1.agreed = false;
                form.Close();
            }
        }

        [Fact]
        public void ViewSwitching_ByRadioButtonAndViewMenu()
        {
            Form1 form = Start();
            TextBox text = Field<TextBox>(form, "textBox1");
            // func_text is static while vlog_text belongs to the form.
            Form1.func_text = "func";
            form.vlog_text = "vlog";

            // Checking radioButton7 is enough to switch the text box to the function view.
            Field<RadioButton>(form, "radioButton7").Checked = true;
            Assert.Equal("func", text.Text);
            Call(form, "logLToolStripMenuItem_Click");
            Assert.Equal("vlog", text.Text);
            // The view menu also moves the radio selection, so the two controls stay in step.
            Assert.True(Field<RadioButton>(form, "radioButton4").Checked);
            Call(form, "csvCToolStripMenuItem1_Click");
            Assert.True(Field<DataGridView>(form, "dataGridView1").Visible);
            Assert.False(text.Visible);
            form.Close();
        }

        [Fact]
        public void EditMenu_SelectAllCopyPasteCut()
        {
            Form1 form = Start();
            TextBox text = Field<TextBox>(form, "textBox1");
            text.Text = "ab";

            Call(form, "selectAllAToolStripMenuItem_Click");
            Call(form, "copyCToolStripMenuItem_Click");
            // Select(2, 0) places the caret after "ab", so pasting the copied "ab" there gives
            // "abab".
            text.Select(2, 0);
            Call(form, "pasteVToolStripMenuItem_Click");
            Assert.Equal("abab", text.Text);
            Call(form, "selectAllAToolStripMenuItem_Click");
            Call(form, "cutXToolStripMenuItem_Click");
            Assert.Equal("", text.Text);
            form.Close();
        }

        [Fact]
        public void EnvironmentEditor_WritesSettingsAndDerivedLimit()
        {
            Form1 form = Start();

            Answer(() => Call(form, "environEToolStripMenuItem_Click"), w =>
            {
                // Boxes are taken in the order of the editor's Controls collection, so index 0 is
                // the delay limit and index 3 the constant-multiplier bit count.
                List<TextBox> boxes = w.Controls.OfType<TextBox>().ToList();
                boxes[0].Text = "7";   // limit delay
                boxes[3].Text = "8";   // const mul bits
                Press(w, "OK");
            });

            Assert.Equal(7, form.eiviron.limit_delay);
            // The limit is derived from the bit count: 8 bits gives 2^8 = 256.
            Assert.Equal(256, form.eiviron.const_mul_limit);
            form.Close();
        }

        [Fact]
        public void Exit_AsksToSave_CancelKeepsWindow_NoCloses()
        {
            Form1 form = Start();
            // A named but unsaved file makes Exit ask whether to save before closing.
            form.top_name = "unsaved";

            // Cancel leaves the window open; No on the exit menu closes and disposes it.
            Answer(() => Call(form, "button3_Click"), w => w.DialogResult = DialogResult.Cancel);
            Assert.False(form.IsDisposed);
            Answer(() => Call(form, "exitXToolStripMenuItem_Click"), w => w.DialogResult = DialogResult.No);
            Assert.True(form.IsDisposed);
        }

        // Save (behind the licence check) writes the source back where it was opened from, also
        // in a folder whose name has a dot
        [Fact]
        public void Save_WritesTheOpenedFileInADottedFolder()
        {
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "save.d");
            // CreateDirectory does nothing if the folder already exists from an earlier run.
            System.IO.Directory.CreateDirectory(folder);
            Form1 form = Start();
            form.mhdl_text = "s = a + b";
            form.ready_mhdl();
            form.top_name = System.IO.Path.Combine(folder, "adder");

            form.save_file(form.top_name);
            Assert.Equal("s = a + b", System.IO.File.ReadAllText(System.IO.Path.Combine(folder, "adder.mhdl")));
            // The dot in "save.d" must not be taken as the file's extension: the file lands as
            // adder.mhdl and top_name is left unchanged.
            Assert.Equal(System.IO.Path.Combine(folder, "adder"), form.top_name);
        }

        [Theory]
        [InlineData("helpHToolStripMenuItem2_Click", "Manual")]
        [InlineData("versionVToolStripMenuItem_Click", "Version")]
        [InlineData("informationIToolStripMenuItem_Click", "Information")]
        [InlineData("button6_Click", "Information")]
        [InlineData("button7_Click", "Information")]
        public void HelpJobs_OpenTheirWindow(string handler, string title)
        {
            Form1 form = Start();

            Call(form, handler);

            // Single fails unless exactly one other window is open; it is closed so the next
            // theory case starts with none.
            Form w = Application.OpenForms.Cast<Form>().Single(f => !(f is Form1));
            Assert.Equal(title, w.Text);
            w.Close();
            form.Close();
        }

        [Fact]
        public void MessageBar_ClickClosesIt()
        {
            Form1 form = Start();
            // Showing the message bar pushes the split container down by 24 pixels, from 86 to
            // 110.
            form.start_cm();
            Assert.True(Field<Panel>(form, "panel2").Visible);
            Assert.Equal(110, Field<SplitContainer>(form, "splitContainer1").Top);

            Call(form, "label2_Click");

            Assert.False(Field<Panel>(form, "panel2").Visible);
            Assert.Equal(86, Field<SplitContainer>(form, "splitContainer1").Top);
            form.Close();
        }

        [Fact]
        public void ErrorListClick_SelectsTheLine()
        {
            Form1 form = Start();
            form.mhdl_text = "a\r\nb\r\nc\r\n";
            form.disp("mhdl");
            form.compile_errors.Add(2, "bad");
            form.disp_error(form.compile_errors);

            // Choosing the list entry selects the matching line in the source text box.
            Field<ListBox>(form, "listBox1").SelectedIndex = 0;

            Assert.StartsWith("c", Field<TextBox>(form, "textBox1").SelectedText);
            form.Close();
        }

        // Compile (behind the licence check) opens the entry editor when the source names no
        // entry and no inputs; the properties typed there are those of #inport.
        [Fact]
        public void EntryEditor_GivesInputsTheirProperties()
        {
            Form1 form = Start();
            form.mhdl_text = "s = a + b\r\n";

            List<string> seen = Answer(() => form.compile1(), w =>
            {
                foreach (TextBox box in w.Controls.OfType<Panel>().Single().Controls.OfType<TextBox>())
                    box.Text = "man(0,255,0)";
                Press(w, "OK");
            });

            Assert.Equal(new[] { "Entry" }, seen);
            Assert.Contains("input [7:0] a,", form.vlog_text);
            form.Close();
        }

        // Closing the entry editor by its title bar stops the compile, as Cancel does.
        [Fact]
        public void EntryEditor_ClosedWindowStopsCompile()
        {
            Form1 form = Start();
            form.mhdl_text = "#nonstop\r\n#inport a man(0,255,0)\r\ns = a + b\r\n";

            // Closing the window by its title bar, not pressing Cancel, must leave vlog_text
            // empty.
            List<string> seen = Answer(() => form.compile1(), w => w.Close());

            Assert.Equal(new[] { "Entry" }, seen);
            Assert.Equal("", form.vlog_text);
            form.Close();
        }
    }
}
