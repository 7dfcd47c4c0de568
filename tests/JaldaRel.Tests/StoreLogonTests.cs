/*
 * Tests logging on to PST store files through FTOutlookProvider. They cover an unprotected file, a
 * password already saved in FTPasswordProvider, a dialog answered until the password is right,
 * cancelling or skipping a protected file, a file another session holds, and the LogonPSTStoreEx
 * variants and AddPSTStoreToSession. Dialogs are answered by AnswerDialogs, whose Windows Forms
 * timer only ticks while a message loop runs on the test thread, such as the loop of a dialog
 * shown during the logon. Each test first sets the profiles with TestPaths.UseProfiles and creates
 * its own store files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using JaldaRel.Helpers;
using JaldaRel.PstBackup.Data.CustomExceptions;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>Opening PST files (004): passwords, the password dialog and locked files.</summary>
    public class StoreLogonTests
    {
        /// <summary>
        /// Runs the action while answering each password dialog it shows, in turn, with the given
        /// passwords (null clicks Cancel); returns how many dialogs were shown.
        /// </summary>
        private static int AnswerDialogs(Action action, bool save, params string[] answers)
        {
            // Answers are used in order. Once the queue is empty every further dialog gets null,
            // which means Cancel, so a logon that keeps asking still ends. For example, with
            // "wrong" and "right" the first dialog gets "wrong", the second "right", and a third
            // would be cancelled.
            var queue = new Queue<string>(answers);
            int shown = 0;
            // This is the Windows Forms timer, so its Tick runs on the thread that owns the dialog
            // and may set the form's controls directly.
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                // A dialog waiting for an answer is visible with an empty password box.
                var form = Application.OpenForms.OfType<FormLogOn>().FirstOrDefault(f => f.Visible && f.TextBoxPass.Text == "");
                if (form == null)
                    return;
                shown++;
                var answer = queue.Count > 0 ? queue.Dequeue() : null;
                var buttons = form.Controls.OfType<Button>().ToList();
                // On Cancel the box still gets "-" rather than staying empty, so the closing form
                // no longer passes the empty-box filter above and is not counted a second time on
                // a later tick.
                form.TextBoxPass.Text = answer ?? "-";
                form.CheckBoxSave.Checked = save;
                // The button is found by name among the form's direct controls; First throws if
                // neither name is present.
                buttons.First(b => b.Name == (answer == null ? "ButtonCancel" : "ButtonOK")).PerformClick();
            };
            timer.Start();
            try
            {
                action();
            }
            finally
            {
                // Stopped in finally so that an action which throws, for example an assertion
                // inside it, does not leave the timer ticking into later tests.
                timer.Stop();
                timer.Dispose();
            }
            return shown;
        }

        /// <summary>
        /// Each call opens a new session and passes a null password by reference; only the last
        /// flag differs between tests.
        /// </summary>
        private static RDOStore Logon(string path, bool skipPassworded = false)
        {
            RDOSession session = new RDOSession();
            string password = null;
            return FTOutlookProvider.LogonPSTStore(ref session, path, TxStoreKind.skPstUnicode, null, ref password, false, true, false, skipPassworded);
        }

        [Fact]
        public void AnUnprotectedPstOpens()
        {
            // An empty profile list, so the file is opened only by its path.
            TestPaths.UseProfiles("");
            var path = TestPaths.NewPst(TestPaths.NewFolder(), "Plain");
            var store = Logon(path);
            Assert.Equal("Plain", store.Name);
            // PstPath holds the full path even when the path passed in is relative.
            Assert.Equal(Path.GetFullPath(path), ((RDOPstStore)store).PstPath);
            store.Session.Logoff();
        }

        [Fact]
        public void AProtectedPstOpensWithItsSavedPassword()
        {
            TestPaths.UseProfiles("");
            var path = TestPaths.NewPst(TestPaths.NewFolder(), "Saved", "secret");
            // With the password saved in advance, the logon must succeed without any dialog, which
            // is what the count of 0 shown below checks.
            FTPasswordProvider.AddPassword(path, "secret");
            int shown = AnswerDialogs(() => Assert.Equal("Saved", Logon(path).Name), false);
            Assert.Equal(0, shown);
        }

        [Fact]
        public void TheDialogAsksUntilThePasswordIsRightAndSavesIt()
        {
            TestPaths.UseProfiles("");
            var path = TestPaths.NewPst(TestPaths.NewFolder(), "Asked", "right");
            RDOStore store = null;
            // save is true, so the save box is ticked on each answer, which is why the right
            // password can be read back afterwards.
            int shown = AnswerDialogs(() => store = Logon(path), true, "wrong", "right");
            // Two dialogs: the first answered "wrong" and refused, the second answered "right".
            Assert.Equal(2, shown);
            Assert.Equal("Asked", store.Name);
            Assert.Equal("right", FTPasswordProvider.GetPassword(path));
        }

        [Fact]
        public void CancelOrSkippingGivesNoStore()
        {
            TestPaths.UseProfiles("");
            var path = TestPaths.NewPst(TestPaths.NewFolder(), "Cancelled", "pw");
            RDOStore store = null;
            // A single null must be wrapped in an array; passed bare it becomes the params array
            // itself, and a Queue cannot be built from null.
            Assert.Equal(1, AnswerDialogs(() => store = Logon(path), false, new string[] { null }));
            Assert.Null(store);
            // With skipPassworded set, a protected file gives null without showing any dialog.
            Assert.Equal(0, AnswerDialogs(() => store = Logon(path, true), false));
            Assert.Null(store);
            // Neither cancelling nor skipping leaves a saved password; the provider returns "" for
            // the path.
            Assert.Equal("", FTPasswordProvider.GetPassword(path));
        }

        [Fact]
        public void AFileAnotherSessionHoldsIsNotAvailable()
        {
            TestPaths.UseProfiles("");
            var path = TestPaths.NewPst(TestPaths.NewFolder(), "Held");
            // A second session keeps the file open, so the helper's logon throws
            // DestinationNotAvailableException instead of returning null.
            var holder = new RDOSession();
            holder.LogonPstStore(path);
            Assert.Throws<DestinationNotAvailableException>(() => Logon(path));
            holder.Logoff();
            Assert.NotNull(Logon(path));
        }

        [Fact]
        public void TheAttemptsFindProfileStoresAndAddFilesToASession()
        {
            var folder = TestPaths.NewFolder();
            var inProfile = TestPaths.NewPst(folder, "Profiled");
            var other = TestPaths.NewPst(folder, "Other");
            var locked = TestPaths.NewPst(folder, "Locked", "pw");
            // One profile section lists two files; "Other" is in no profile and must be added to
            // the session explicitly.
            TestPaths.UseProfiles("[Main]\npst=" + inProfile + "\npst=" + locked);

            RDOSession session = new RDOSession();
            bool isProtected = false;
            Assert.Equal("Profiled", FTOutlookProvider.LogonPSTStoreEx(ref session, inProfile, ref isProtected, TxStoreKind.skPstUnicode).Name);
            // The protected file from the profile gives null and sets isProtected instead of
            // asking for a password.
            Assert.Null(FTOutlookProvider.LogonPSTStoreEx(ref session, locked, ref isProtected, TxStoreKind.skPstUnicode));
            Assert.True(isProtected);

            string password = null;
            isProtected = false;
            // The display name passed here does not rename the store: it still reports "Other".
            var added = FTOutlookProvider.LogonPSTStoreEx4(ref session, other, "Other copy", ref password, ref isProtected, TxStoreKind.skPstUnicode);
            Assert.Equal("Other", added.Name);
            // The count of three includes the store just added.
            Assert.Equal(3, session.Stores.Count);
            Assert.Same(added, FTOutlookProvider.GetUnwrappedStore(added));

            password = "pw";
            // The right password opens the protected file, here with the ANSI store kind.
            Assert.NotNull(FTOutlookProvider.LogonPSTStoreEx3(ref session, locked, ref password, ref isProtected, TxStoreKind.skPstAnsi));
            password = "bad";
            Assert.Null(FTOutlookProvider.LogonPSTStoreEx2(ref session, locked, TxStoreKind.skPstUnicode, null, ref password, ref isProtected));
            session.Logoff();
            // Once the session has logged off, Ex4 returns null rather than throwing.
            Assert.Null(FTOutlookProvider.LogonPSTStoreEx4(ref session, other, null, ref password, ref isProtected, TxStoreKind.skPstUnicode));

            password = null;
            // Adding to a session that is not logged on gives null; after Logon the same call adds
            // the store.
            Assert.Null(FTOutlookProvider.AddPSTStoreToSession(ref session, other, TxStoreKind.skPstUnicode, null, ref password, false, true, false));
            session.Logon();
            Assert.Equal("Other", FTOutlookProvider.AddPSTStoreToSession(ref session, other, TxStoreKind.skPstUnicode, null, ref password, false, true, false).Name);
            // The protected file with the extra final argument set gives null.
            Assert.Null(FTOutlookProvider.AddPSTStoreToSession(ref session, locked, TxStoreKind.skPstUnicode, null, ref password, false, true, false, true));
            session.Logoff();
        }
    }
}
