/*
 * Tests drive Form1 through its Button1 against files in a fresh working folder. The constructor
 * builds that folder and its input and output directories and shows the form. Write fills the
 * input file with numbered records, and Click presses the button while a timer records and
 * dismisses any modal message boxes. Each test then checks the output lines, the button caption or
 * the collected messages. The current directory is process-wide, so test parallelization is
 * switched off for the assembly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WindowsApplication1.Tests
{
    /// <summary>
    /// Runs Form1 in a new working folder laid out as the README lays it: under MONO_IOMAP=all
    /// the fixed "C:\..." paths resolve below it.
    /// </summary>
    public class Form1Tests : IDisposable
    {
        private const string Input = "C:/Program Files/procad/Verify/ncvout.cl";
        private const string Output = "C:/Users/cncuser/Documents/Procad-CL/Gcode.txt";
        /// <summary>
        /// xUnit builds a new class instance for each test, so every test gets its own Form1 and
        /// folder.
        /// </summary>
        private readonly Form1 form = new Form1();

        public Form1Tests()
        {
            // A random folder name means each test starts with neither the input file nor the
            // output file present.
            Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName);
            Directory.CreateDirectory(Path.GetDirectoryName(Input));
            Directory.CreateDirectory(Path.GetDirectoryName(Output));
            // PerformClick only raises Click when the button can be selected, which needs the form
            // to be visible.
            form.Show();
        }

        public void Dispose() => form.Close();

        private Control Button1 => form.Controls["Button1"];

        private static void Write(params string[] records)
        {
            // Records are numbered from 0001, so the second record "LOADTL/1" is written as "0002
            // LOADTL/1".
            File.WriteAllLines(Input, records.Select((r, n) => (n + 1).ToString("0000") + " " + r));
        }

        /// <summary>Clicks Button1 and returns the texts of the message boxes it showed.</summary>
        private List<string> Click()
        {
            var messages = new List<string>();
            using (var timer = new Timer { Interval = 50 })
            {
                // PerformClick blocks while a message box is open, but the box's modal loop still
                // pumps timer ticks. This handler reads the box text through the non-public
                // UIAMessage property and closes the box with OK.
                timer.Tick += (s, e) =>
                {
                    foreach (var box in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray())
                    {
                        messages.Add((string)box.GetType().GetProperty("UIAMessage", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                        box.DialogResult = DialogResult.OK;
                    }
                };
                timer.Start();
                ((Button)Button1).PerformClick();
            }
            return messages;
        }

        [Fact]
        public void StartOpensForm1()
        {
            string shown = null;
            using (var timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    // Main blocks in its own message loop. The tick finds the Form1 it opened,
                    // skipping the test's own form, records its caption and closes it so Invoke
                    // can return.
                    foreach (var started in Application.OpenForms.OfType<Form1>().Where(f => f != form).ToArray())
                    {
                        shown = started.Controls["Button1"].Text;
                        started.Close();
                    }
                };
                timer.Start();
                typeof(Form1).Assembly.EntryPoint.Invoke(null, new object[] { new string[0] });
            }
            Assert.Equal("Button1", shown);
        }

        [Fact]
        public void Button1WritesTheGcodeAndReadsReady()
        {
            string[] job = { "PARTNO/ TEST", "LOADTL/1", "SPINDL/CLW , 1200", "RAPID", "GOTO  / 1.0000, 2.0000, 0.5000",
                "FEDRAT/IPM , 10.0000", "GOTO  / 3.0000, 2.0000, -0.2500",
                "CIRCLE/3.0000, 3.0000, -0.2500, 0.0000, 0.0000, 1.0000, 1.0000", "GOTO  / 4.0000, 3.0000, -0.2500" };
            // A CIRCLE line takes its endpoint from the next GOTO and its radius from its last
            // value. The sixth value 1.0 gives G3, as does 0.5 in the next test, while -1.0 gives
            // G2.
            string[] written = { "M06 T1", "M3 S1200", "G0 X1. Y2. Z0.5", "G1 X3. Y2. Z-0.25 F10.", "G3 X4. Y3. Z-0.25 R1.", "M30" };
            Write(job);
            // A successful run shows no message box.
            Assert.Empty(Click());
            Assert.Equal(written, File.ReadAllLines(Output));
            Assert.Equal("Ready", Button1.Text);
            // A second click leaves exactly the same lines, so the output file is replaced rather
            // than appended to.
            Click();
            Assert.Equal(written, File.ReadAllLines(Output));
        }

        [Fact]
        public void WordsFollowTheirCommandsAndFeedIsWrittenOnlyWhenItChanges()
        {
            Write("LOADTL/3", "SPINDL/CCLW, 500", "FEDRAT/IPM , 10.0000", "GOTO  / 1.0000, 0.0000, 0.0000",
                "GOTO  / 2.0000, 0.0000, 0.0000", "CIRCLE/ 2.0000, 1.0000, 0.0000, 0.0000, 0.0000, -1.0000, 1.0000",
                "GOTO  / 3.0000, 1.0000, 0.0000", "FEDRAT/IPM , 12.0000",
                "CIRCLE/ 3.0000, 2.0000, 0.0000, 0.0000, 0.0000, 0.5000, 1.0000", "GOTO  / 3.0000, 3.0000, 0.0000",
                "RAPID", "GOTO  / 3.0000, 3.0000, 1.0000");
            Click();
            // F10 rides on the first G1 only. FEDRAT 12 attaches F12 to the following G3, RAPID
            // turns the next GOTO into G0, and CCLW gives M4.
            Assert.Equal(new[] { "M06 T3", "M4 S500", "G1 X1. Y0. Z0. F10.", "G1 X2. Y0. Z0.", "G2 X3. Y1. Z0. R1.",
                "G3 X3. Y3. Z0. R1. F12.", "G0 X3. Y3. Z1.", "M30" }, File.ReadAllLines(Output));
        }

        [Theory]
        [InlineData(1.23456, "1.2346", "en-US")]
        [InlineData(2, "2.", "en-US")]
        [InlineData(1.23456, "1.2346", "de-DE")]
        public void RoundsHalfUpAndAddsAPointToWholeNumbers(double value, string expected, string culture)
        {
            var before = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo(culture);
            try
            {
                // Rounding 1.23456 to four places gives 1.2346. A whole 2 becomes "2.", and the
                // de-DE case shows the separator stays a point.
                Assert.Equal(expected, form.Round(value, 4));
            }
            finally
            {
                // The culture is restored so later tests on this thread keep the original culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = before;
            }
        }

        [Fact]
        public void MissingInputEndsInTheErrorMessageAndNoOutput()
        {
            // With no input file, exactly one message is shown, no output is written and the
            // caption stays unchanged.
            Assert.StartsWith("I ran into an error\r\n", Click().Single());
            Assert.False(File.Exists(Output));
            Assert.Equal("Button1", Button1.Text);
        }
    }
}
