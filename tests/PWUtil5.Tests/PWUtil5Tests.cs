/*
 * Unit tests for PWUtil5 pieces: the language file lookup with defaults, and AsyncResultFactory
 * passing on a worker's exception and running an action with a null parameter. A last test checks
 * that ButtonBar widens a button only up to the maximum set for it. That test builds and shows its
 * form on a background thread of its own and reads the width after Join.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using PWUtil5.ButtonLibrary;
using Xunit;

namespace PWUtil5.Tests
{
    public class PWUtil5Tests
    {
        [Fact]
        public void LanguageReturnsFileTextAndDefaultForMissingKey()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            // The file is named <prefix>.<language>; [Main] gives language, file and LCID, and
            // [frmTest] holds the one key read back.
            File.WriteAllText(Path.Combine(dir, "TESTLNG.ENG"),
                "[Main]\r\nLanguage=English\r\nFile=TESTLNG.ENG\r\nLCID=409\r\n[frmTest]\r\nCaption=Hello\r\n");
            var lang = new clsLanguage(dir, "TESTLNG", "TESTENG.CHM", "ENG", "English", 1033);

            Assert.Equal("Hello", lang.GetString("frmTest", "Caption", "Hallo"));
            // "Missing" is absent from [frmTest], so the default passed in is returned.
            Assert.Equal("Vorgabe", lang.GetString("frmTest", "Missing", "Vorgabe"));
        }

        [Fact]
        public void FactoryHandsWorkerExceptionToEndAction()
        {
            var par = new ActionParameter(new AsyncResult<bool>(null, null), "");
            IAsyncResult ar = AsyncResultFactory.StartAction(par, state =>
                ((AsyncResult<bool>)((ActionParameter)state).AsyncResult).SetAsCompleted(new InvalidOperationException("worker"), false));

            var ex = Assert.Throws<InvalidOperationException>(() => AsyncResultFactory.EndActionBool(ar));
            Assert.Equal("worker", ex.Message);
        }

        [Fact]
        public void FactoryStartsAnActionWithoutParameter()
        {
            object got = "";
            var ran = new ManualResetEventSlim();
            // With a null parameter StartAction returns null yet still runs the delegate. got
            // starts as "", so a null afterwards shows the delegate received null as its state.
            Assert.Null(AsyncResultFactory.StartAction(null, state => { got = state; ran.Set(); }));

            Assert.True(ran.Wait(5000));
            Assert.Null(got);
        }

        [Fact]
        public void ButtonBarGrowsAButtonToItsMaxWidthAndStops()
        {
            Button ok = null;
            var thread = new Thread(() =>
            {
                var form = new Form { Width = 300 };
                var bar = new ButtonBar { Width = 200 };
                ok = new Button { Width = 80, TabIndex = 0 };
                bar.Controls.Add(ok);
                bar.Controls.Add(new Button { Left = 88, Width = 80, TabIndex = 1 });
                form.Controls.Add(bar);
                form.Show();
                // The limit of 100 is set before the bar grows from 200 to 400; ok starts at 80,
                // so only the limit keeps it from growing further.
                bar.SetMaxWidth(ok, 100);
                bar.Width = 400;
            }) { IsBackground = true };
            thread.Start();

            // Joins for up to 10 s; ok's width is read only after the form's thread has finished.
            Assert.True(thread.Join(10000));
            Assert.Equal(100, ok.Width);
        }
    }
}
