/*
 * Sends Tcl commands to the hosted Default.aspx and checks the answers, the session cookie and the
 * log files in the site copy. DefaultPageTests share one site from the Started fixture, which has
 * a one-minute session timeout and is started by a first request before any test runs.
 * ServerLifeTests build a fresh site for each test, with a twenty-minute timeout and some startup
 * settings replaced. Get takes the cookie by reference, so a test keeps its session by passing the
 * same cookie again and starts a new session by passing null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace orAspWebRoot.Tests
{
    /// <summary>The application as the host joins it, with the shipped settings.</summary>
    /// <remarks>Every hosted copy of the site shares the one process environment (CDSROOT), so the classes run one after another.</remarks>
    [Collection("Site")]
    public class DefaultPageTests : IClassFixture<DefaultPageTests.Started>
    {
        public class Started
        {
            /// <summary>
            /// No settings are replaced, so the shipped Web.config values apply. The "1" becomes
            /// the sessionState timeout in minutes, which is short enough for the session-end test
            /// to watch a session expire.
            /// </summary>
            public readonly Site Site = new Site(new Dictionary<string, string>(), "1");

            public Started()
            {
                // The first request starts the server, as a client's does.
                string cookie = null;
                Site.Host.Get(Tcl("list"), ref cookie);
            }
        }

        private readonly Site mSite;

        public DefaultPageTests(Started started)
        {
            mSite = started.Site;
        }

        /// <summary>
        /// Builds the query for Default.aspx: methodLabel selects executeTcl and methodParams
        /// carries the command, percent-encoded so that spaces, braces and dollar signs survive.
        /// For example, "list a" gives methodLabel=executeTcl&amp;methodParams=list%20a.
        /// </summary>
        internal static string Tcl(string command)
        {
            return "methodLabel=executeTcl&methodParams=" + Uri.EscapeDataString(command);
        }

        [Fact]
        public void ServerStartRunsTheStartupStepsAndLogsThem()
        {
            string cookie = null;
            // The server appends the session id to each command. Wrapping the body in an apply
            // lambda with one sid parameter absorbs that id, so the answer is the body's result
            // alone.
            mSite.Host.Get(Tcl("apply {sid {puts {to the log}}}"), ref cookie);
            // Site joins this setting onto the copy's root, so a tail of "." means CDSROOT names
            // the site root itself.
            Assert.Equal(".", mSite.Host.Get(Tcl("apply {sid {file tail $::env(CDSROOT)}}"), ref cookie));
            // lsearch gives -1 when nothing matches, so each expr is 1 or 0. "1 1" means that both
            // the copy's normalized tclscripts folder and some entry ending in orweb are on the
            // auto path.
            Assert.Equal("1 1", mSite.Host.Get(Tcl("apply {sid {list [expr {[lsearch -exact $::auto_path [file normalize {" + mSite.Root + "/tools/capture/tclscripts}]] >= 0}] [expr {[lsearch $::auto_path *orweb] >= 0}]}}"), ref cookie));

            string log = mSite.Log("orserverlog.txt");
            // Each step must follow the closing bracket of a level tag such as [Important], then
            // the application name.
            foreach (string step in new[] { "Creating Tcl_Interpreter", "Initializing Tcl: Return Code: 0", "Initializing Channels",
                "Redfining Channels", "Setting Tcl Environment", "Setting Tcl AutoPath", "Setting Tcl Load Startup Script",
                "The server startup script is correct" })
                Assert.Contains("] orAspWebRoot: " + step, log);
            // Polled for up to five seconds, since the puts output may reach the file after the
            // answer has come back.
            Assert.True(mSite.LogHas("orwebstdout.txt", "to the log", 5));
            Assert.True(File.Exists(Path.Combine(mSite.Root, "logs", "orwebstderr.txt")));
        }

        [Fact]
        public void ExecuteTclAnswersTheResultWithTheSessionIdAppended()
        {
            string cookie = null;
            string answer = mSite.Host.Get(Tcl("list a"), ref cookie);
            // The cookie is name=value, so the part after "=" is the session id; "list a" answers
            // "a" followed by that id.
            Assert.Equal("a " + cookie.Split('=')[1], answer);
            // The words are taken as they are, not substituted.
            Assert.Equal("cost {$5} " + cookie.Split('=')[1], mSite.Host.Get(Tcl("list cost $5"), ref cookie));
            // An error answers with the Tcl message alone, with no session id after it.
            Assert.Equal("invalid command name \"nosuchcommand\"", mSite.Host.Get(Tcl("nosuchcommand"), ref cookie));
        }

        [Fact]
        public void SessionStartAndEndReachTheStartupScript()
        {
            string first = null, second = null;
            mSite.Host.Get(Tcl("list"), ref first);
            string sid = first.Split('=')[1];
            Assert.Contains(sid, mSite.Host.Get(Tcl("apply {sid {set ::orSessions}}"), ref first));
            // The site's sessions time out after a minute idle; an ended one leaves the open sessions.
            Assert.True(mSite.LogHas("orserverlog.txt", "Session ending for client with session id: " + sid, 150));
            // A null cookie starts a second session. Its id is listed while the expired one is
            // gone; the 150-second poll leaves room past the one-minute timeout.
            string sessions = mSite.Host.Get(Tcl("apply {sid {set ::orSessions}}"), ref second);
            Assert.DoesNotContain(sid, sessions);
            Assert.Contains(second.Split('=')[1], sessions);
        }

        [Fact]
        public void FirstExecuteTclMapsTheSitesVirtualDirectories()
        {
            string cookie = null;
            // lsort -stride 2 sorts the name and folder pairs by name, so the answer does not
            // depend on the array's order.
            Assert.Equal("/ . /tclscripts tools/capture/tclscripts",
                mSite.Host.Get(Tcl("apply {sid {lsort -stride 2 [array get ::orVirtualDirs]}}"), ref cookie));
        }

        [Fact]
        public void ExactRestrictedNameIsRefused()
        {
            string cookie = null;
            // A first request opens the session, so the refusal message can name its id.
            mSite.Host.Get(Tcl("list"), ref cookie);
            string sid = cookie.Split('=')[1];
            Assert.Equal("Attempting to call restricted command: _calrebexOrSessionEnd " + sid + " : Permission denied",
                mSite.Host.Get(Tcl("_calrebexOrSessionEnd"), ref cookie));
            // The session is still open, so the refused session-end procedure did not run.
            Assert.Contains(sid, mSite.Host.Get(Tcl("apply {sid {set ::orSessions}}"), ref cookie));
        }
    }

    [Collection("Site")]
    public class ServerLifeTests
    {
        [Fact]
        public void ServerEndCallsTheStartupScript()
        {
            // With a twenty-minute timeout the session cannot expire during the test, so only the
            // server end can report it.
            Site site = new Site(new Dictionary<string, string>(), "20");
            string cookie = null;
            site.Host.Get(DefaultPageTests.Tcl("list"), ref cookie);
            site.Host.End();
            // Unloading the domain ends the application, and the startup script then reports the
            // open session on standard output; this is polled for up to 30 seconds.
            Assert.True(site.LogHas("orwebstdout.txt", "Server end, open sessions: " + cookie.Split('=')[1], 30));
            Assert.Contains("[Important] orAspWebRoot: Server terminating", site.Log("orserverlog.txt"));
        }

        [Fact]
        public void StartupScriptInAFolderWithASpaceIsSourced()
        {
            string dir = Path.Combine(Path.GetTempPath(), "orweb start " + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // The server accepts this script's init procedure, as the answer below shows, while
            // the next test's script, which returns 1, is refused.
            File.WriteAllText(Path.Combine(dir, "startup.tcl"), "proc _calrebexOrServerInit {} { return 8157 }\n");
            Site site = new Site(new Dictionary<string, string> { { "ORWEB_STARTUP_SERVERTCL", Path.Combine(dir, "startup.tcl") } }, "20");
            string cookie = null;
            Assert.Equal("a", site.Host.Get(DefaultPageTests.Tcl("apply {sid {list a}}"), ref cookie));
            Directory.Delete(dir, true);
        }

        [Fact]
        public void StartupScriptThatDoesNotValidateFailsEveryRequestAndLogsOnlyToItsLevel()
        {
            string bad = Path.Combine(Path.GetTempPath(), "orweb-bad-" + Guid.NewGuid().ToString("N") + ".tcl");
            File.WriteAllText(bad, "proc _calrebexOrServerInit {} { return 1 }\n");
            // Level "0" keeps Critical lines in the log and leaves out Important ones, as the
            // assertions show.
            Site site = new Site(new Dictionary<string, string> { { "ORWEB_STARTUP_SERVERTCL", bad }, { "ORWEB_LOGLEVEL", "0" } }, "20");
            string cookie = null;
            // Every request answers with the init failure text instead of running its command.
            Assert.Equal(" Server Init Failed. Error Code: 0x00F0F0", site.Host.Get(DefaultPageTests.Tcl("list"), ref cookie));
            string log = site.Log("orserverlog.txt");
            Assert.Contains("[Critical] orAspWebRoot: The server is missing the required initialization files and procedures", log);
            Assert.DoesNotContain("[Important]", log);
            File.Delete(bad);
        }
    }
}
