/*
 * Exercises the static FTLog logger end to end: it configures local, debug and per-profile server
 * log files, writes through them, and then reads the files back to check which lines landed where.
 * FTLog and Trace.Listeners are process-wide, so Dispose, which xUnit runs after each test,
 * flushes the logger and clears every listener to stop one test's files or listeners leaking into
 * the next. LogName gives the file names the assertions look for. Size upkeep is checked through
 * TruncateLogs and CheckSizeTraceListener, and problem reports through ReportProblem, whose mail
 * is read back with a Redemption session.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using JaldaRel.Log;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>The log (002): local, debug and per-profile server logs, and size upkeep.</summary>
    public class LogTests : IDisposable
    {
        /// <summary>
        /// Builds the expected log path as app_user_machine.log, with _profile added before the
        /// extension when a profile is given, so app "srv" and profile "Work" give
        /// srv_&lt;user&gt;_&lt;machine&gt;_Work.log; a null profile gives the local log's name.
        /// </summary>
        private static string LogName(string folder, string app, string profile = null)
        {
            var name = app + "_" + Environment.UserName + "_" + Environment.MachineName + (profile == null ? "" : "_" + profile) + ".log";
            return Path.Combine(folder, name);
        }

        public void Dispose()
        {
            // FlushAndDispose releases FTLog's open files so the next test can configure fresh
            // ones. Clearing Trace.Listeners also drops a FailingListener a test may have left in
            // the global collection.
            FTLog.FlushAndDispose();
            Trace.Listeners.Clear();
        }

        /// <summary>A listener whose writes fail, as a closed one does.</summary>
        private class FailingListener : TraceListener
        {
            /// <summary>
            /// Both write paths throw IOException, so a test can imitate a listener whose file has
            /// been closed under it.
            /// </summary>
            public override void Write(string message) { throw new IOException("closed"); }
            public override void WriteLine(string message) { throw new IOException("closed"); }
        }

        [Fact]
        public void LocalAndDebugLinesReachTheirFiles()
        {
            var folder = Path.Combine(TestPaths.NewFolder(), "logs");
            // Only the local log exists at this point, so the debug line written next has no debug
            // file to reach, and the assert on debug.log checks that it never appears there.
            FTLog.Configure(folder, "app", 0, 0);
            FTLog.Debug("hidden before debug is on");
            FTLog.ConfigureDebug(folder, 0, 0);
            FTLog.Error("an error");
            FTLog.Information("some information");
            FTLog.Debug("a debug line");
            // The true flag sends this debug line to the local log as well; the plain debug line
            // above it must stay out of that file.
            FTLog.Debug("a debug error", true);
            FTLog.Error("wrapped", new InvalidOperationException("inner failure"));
            FTLog.EmptyLine();
            // Flushing before reading puts buffered lines on disk and releases the files.
            FTLog.FlushAndDispose();

            var local = File.ReadAllText(LogName(folder, "app"));
            Assert.Contains("Error: ", local);
            Assert.Contains("an error", local);
            Assert.Contains("Information: ", local);
            Assert.Contains("inner failure", local);
            Assert.Contains("a debug error", local);
            Assert.DoesNotContain("a debug line", local);
            // EmptyLine shows up as two newlines in a row.
            Assert.Contains(Environment.NewLine + Environment.NewLine, local);

            var debug = File.ReadAllText(Path.Combine(folder, "debug.log"));
            Assert.Contains("Debug: ", debug);
            Assert.Contains("a debug line", debug);
            // Information lines are copied into debug.log, but plain debug lines are not copied
            // into the local log.
            Assert.Contains("some information", debug);
            Assert.DoesNotContain("hidden before debug is on", debug);
        }

        [Fact]
        public void ServerLinesGoToTheProfilesFileAndToEveryServerLogWithoutAProfile()
        {
            var root = TestPaths.NewFolder();
            var server = TestPaths.NewFolder();
            // Sets up the local log in root and server logging for app "srv" with profile Work;
            // the asserts below expect the local log to mention "Server log".
            FTLog.Configure(root, server, "srv", "Work", 0, 0);
            FTLog.ServerInformation("started", server, "Work", 0, 0);
            // Profile Home was never configured, yet writing for it still creates and fills its
            // own file.
            FTLog.ServerError("failed", server, "Home", 0, 0);
            FTLog.EmptyLineServer(server, "Home", 0, 0);
            // A null profile sends the line to every open server log, so both the Work and Home
            // files receive it.
            FTLog.ServerInformation("to all", server, null, 0, 0);

            var work = File.ReadAllText(LogName(server, "srv", "Work"));
            var home = File.ReadAllText(LogName(server, "srv", "Home"));
            Assert.Contains("Info:\tstarted", work);
            Assert.Contains("Error:\tfailed", home);
            Assert.DoesNotContain("failed", work);
            Assert.Contains("to all", work);
            Assert.Contains("to all", home);
            Assert.Contains("Server log", File.ReadAllText(LogName(root, "srv")));

            // A failed write rebuilds the listener on the profile's own file.
            Trace.Listeners.Remove("ServerListenerWork");
            // Reusing the name of Work's listener makes the next Work write hit this throwing
            // listener.
            Trace.Listeners.Add(new FailingListener { Name = "ServerListenerWork" });
            FTLog.ServerInformation("after a failed write", server, "Work", 0, 0);
            Assert.Contains("Info:\tafter a failed write", File.ReadAllText(LogName(server, "srv", "Work")));
        }

        [Fact]
        public void ALogPastItsLimitIsCutToItsTailAndTheWholeKeptAside()
        {
            var folder = TestPaths.NewFolder();
            var file = Path.Combine(folder, "big.log");
            // Each line is "Müller " (8 UTF-8 bytes, since ü takes two) plus the number and \n, so
            // the lines run from 10 to 12 bytes and the file is 100 + 990 + 3600 = 4690 bytes, far
            // above the 1023 the asserts allow afterwards.
            File.WriteAllText(file, string.Concat(Enumerable.Range(0, 400).Select(i => "Müller " + i + "\n")));
            long before = new FileInfo(file).Length;

            FTLog.TruncateLogs(folder, 1, 1);

            var kept = File.ReadAllText(file);
            // The kept text must begin with "Müller " and end with the last line, so the cut falls
            // on a line boundary and never splits the two-byte ü.
            Assert.InRange(new FileInfo(file).Length, 900, 1023);
            Assert.EndsWith("Müller 399\n", kept);
            Assert.StartsWith("Müller ", kept);
            // The whole original goes aside as big_old.txt with its byte length unchanged.
            Assert.Equal(before, new FileInfo(Path.Combine(folder, "big_old.txt")).Length);

            var small = Path.Combine(folder, "small.log");
            File.WriteAllText(small, "short\n");
            // A file under the limit is left exactly as it was.
            FTLog.TruncateLogs(folder, 1, 1);
            Assert.Equal("short\n", File.ReadAllText(small));
        }

        [Fact]
        public void TheSizeCheckingListenerCutsItsFileOnTheFirstWriteOverTheLimit()
        {
            var file = Path.Combine(TestPaths.NewFolder(), "checked.log");
            // A 3001-byte x line comes before a 601-byte y line; after the first write the x line
            // must be gone while the y line and the new text remain.
            File.WriteAllText(file, new string('x', 3000) + "\n" + new string('y', 600) + "\n");
            var listener = new CheckSizeTraceListener("checked", file, 2, 1);
            listener.WriteLine("after");
            var text = File.ReadAllText(file);
            Assert.DoesNotContain("x", text);
            Assert.Contains("yyyy", text);
            Assert.Contains("after", text);
        }

        [Fact]
        public void AProblemReportIsSentWithTheLogsAttached()
        {
            var folder = TestPaths.NewFolder();
            // Makes Personal.pst the test profile's default store, which the report is sent from.
            TestPaths.UseProfiles("[Outlook]\npst=" + Path.Combine(folder, "Personal.pst"));
            var logs = Path.Combine(folder, "logs");
            FTLog.Configure(logs, "report", 0, 0);
            FTLog.Information("something to report");
            // other.log should be attached and notes.txt should not, so only .log files in the log
            // folder go with the report.
            File.WriteAllText(Path.Combine(logs, "other.log"), "more");
            File.WriteAllText(Path.Combine(logs, "notes.txt"), "not a log");

            // The body holds a literal backslash-n, which the assert below expects to become a
            // real newline.
            FTLog.ReportProblem("support@example.com", "Problem report", "first\\nsecond", new RDOSession());

            var session = new RDOSession();
            // A fresh session reads the mailbox back. An empty Outbox and one item in Sent Items
            // show that the mail was actually sent, not just queued.
            session.Logon();
            Assert.Equal(0, session.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox).Items.Count);
            var sent = session.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Items;
            Assert.Equal(1, sent.Count);
            var mail = sent[1];
            Assert.Equal("support@example.com", mail.To);
            Assert.Equal("Problem report", mail.Subject);
            Assert.Equal("first\nsecond", mail.Body);
            var names = Enumerable.Range(1, mail.Attachments.Count).Select(i => mail.Attachments[i].FileName).OrderBy(n => n).ToList();
            Assert.Equal(new[] { "other.log", Path.GetFileName(LogName(logs, "report")) }.OrderBy(n => n), names);
        }

        [Fact]
        public void AProblemReportFromAPasswordProtectedDefaultStoreFails()
        {
            var pst = Path.Combine(TestPaths.NewFolder(), "Secret.pst");
            // The store file carries a password attribute, so the default store counts as
            // password-protected.
            File.WriteAllText(pst, "<pst name=\"Secret\" password=\"pw\" />");
            TestPaths.UseProfiles("[Outlook]\npst=" + pst);

            // Assert.Throws matches the exact type, so ReportProblem must throw a plain Exception
            // and not a subtype.
            var ex = Assert.Throws<Exception>(() => FTLog.ReportProblem("support@example.com", "Problem", "body", new RDOSession()));
            Assert.Equal("Unable to send the problem report. Default Outlook PST is password-protected.", ex.Message);
        }
    }
}
