/*
 * Exercises the crawler end to end against a tiny site served on loopback. The constructor binds
 * an HttpListener to a free port, and a background thread answers requests from a fixed page
 * table. Each test creates frmMain and reaches its private fields, controls and methods through
 * reflection. It then sets the filter the way Extract would, runs a crawl and parses the resulting
 * sitemap text. One page is never answered, so a test can abort a crawl mid-request.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Xunit;

namespace SiteMapGen.Tests {
    // Run_Spider against a small site served on 127.0.0.1 by the test. frmMain needs an X display (xvfb-run).
    public class SpiderTests : IDisposable {
        private readonly HttpListener listener = new HttpListener();
        private readonly string root;
        private readonly System.Collections.Generic.List<HttpListenerContext> held = new System.Collections.Generic.List<HttpListenerContext>();

        public SpiderTests() {
            // Port 0 lets the system pick a free port. The probe is stopped so that the
            // HttpListener can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            root = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            listener.Prefixes.Add(root);
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose() {
            // Closing the listener makes GetContext throw, which ends Serve.
            listener.Close();
        }

        private void Serve() {
            while (listener.IsListening) {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); } catch (Exception) { return; }
                string page;
                switch (ctx.Request.Url.AbsolutePath) {
                    // The root page links to a.html and to b.html with a fragment that must
                    // collapse to b.html. It also has an off-site link and a mailto link that must
                    // be ignored. The uppercase A HREF in single quotes covers the other quoting
                    // branch of the regex.
                    case "/": page = "<a href=\"a.html\">A</a> <A HREF='b.html#x'>B</A> <a href=\"http://other.example/\">o</a> <a href=\"mailto:me@here\">m</a>"; break;
                    // This page has an unquoted href back to the root and an entity-encoded query
                    // that must appear decoded. It also links to gone.html, which hits the 404
                    // branch and is left out.
                    case "/a.html": page = "<a href=/>home</a> <a href=\"sub/c.html?p=1&amp;q=2\">C</a> <a href=\"gone.html\">gone</a>"; break;
                    case "/b.html": page = "<a href=\"a.html\">A</a>"; break;
                    case "/sub/c.html": page = "<a href=\"../b.html\">B</a>"; break;
                    // The context is kept and no response is sent, so the client stays blocked on
                    // this request until the crawl is aborted.
                    case "/held.html": lock (held) { held.Add(ctx); } continue;   // never answered
                    default: ctx.Response.StatusCode = 404; page = "missing"; break;
                }
                byte[] body = Encoding.UTF8.GetBytes("<html><body>" + page + "</body></html>");
                ctx.Response.ContentType = "text/html";
                ctx.Response.OutputStream.Write(body, 0, body.Length);
                ctx.Response.Close();
            }
        }

        private static object Field(frmMain form, string name) {
            return typeof(frmMain).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
        }

        private static void SetField(frmMain form, string name, object value) {
            typeof(frmMain).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, value);
        }

        // what Extract does with filter.cfg's text before it starts the spider
        private static void SetFilter(frmMain form, string filter) {
            // Both the raw string and its split array are set. For example, "news,,PRIVATE" splits
            // into "news", "" and "PRIVATE".
            SetField(form, "strFilter", filter);
            SetField(form, "arrFilter", filter.Split(','));
        }

        private string[] Spider(string filter, out frmMain form) {
            form = new frmMain();
            SetFilter(form, filter);
            ((TextBox)typeof(frmMain).GetProperty("txtURL", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).Text = root;
            // The method is invoked on the test thread, so the sitemap is complete when the call
            // returns.
            typeof(frmMain).GetMethod("Run_Spider", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, null);
            return Sitemap(form);
        }

        private static string[] Sitemap(frmMain form) {
            var sitemap = ((RichTextBox)typeof(frmMain).GetProperty("txtSitemap", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).Text;
            XNamespace ns = "http://www.sitemaps.org/schemas/sitemap/0.9";
            // Parsing undoes the XML escaping, so each loc is compared against a plain "&".
            return XDocument.Parse(sitemap).Root.Elements(ns + "url").Select(u => (string)u.Element(ns + "loc")).ToArray();
        }

        [Fact]
        public void Spider_ListsEverySitePageOnceInTheSitemap() {
            frmMain form;
            var locs = Spider("", out form);
            // This is breadth-first order: the root queues a.html and b.html, then a.html adds
            // sub/c.html and gone.html. The 404 for gone.html leaves four entries.
            Assert.Equal(new[] { root, root + "a.html", root + "b.html", root + "sub/c.html?p=1&q=2" }, locs);
            Assert.Equal("4", ((Label)typeof(frmMain).GetProperty("lblTotal", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).Text);
            Assert.Equal(4, ((ListBox)typeof(frmMain).GetProperty("lbSuccess", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).Items.Count);
        }

        [Fact]
        public void Spider_LeavesFilteredUrlsOutAndDoesNotFollowThem() {
            frmMain form;
            // a.html is the only way to c.html, so filtering a.html leaves both out
            var locs = Spider("A.HTML", out form);
            Assert.Equal(new[] { root, root + "b.html" }, locs);
        }

        // Extract starts the spider in a thread, Stop Extract ends it with th.Abort() while it waits for a page
        private static Thread Extract(frmMain form, string url) {
            ((TextBox)typeof(frmMain).GetProperty("txtURL", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).Text = url;
            var th = new Thread((ThreadStart)Delegate.CreateDelegate(typeof(ThreadStart), form, "StartSpider"));
            th.Start();
            return th;
        }

        [Fact]
        public void Spider_ListsThePagesAgainAfterStopExtractTwiceWhileAPageWasAwaited() {
            frmMain form = new frmMain();
            SetFilter(form, "");
            for (int i = 1; i <= 2; i++) {   // two aborted requests would hold both connections to the site (the limit is 2)
                var th = Extract(form, root + "held.html");
                while (held.Count < i) Thread.Sleep(50);
                th.Abort();
                th.Join();
            }
            // If the aborted requests still held both connections, this crawl would stall. The
            // 20-second Join turns that stall into a failure instead of a hang.
            Assert.True(Extract(form, root).Join(20000));
            Assert.Equal(new[] { root, root + "a.html", root + "b.html", root + "sub/c.html?p=1&q=2" }, Sitemap(form));
        }

        [Fact]
        public void IsFiltered_MatchesAnyNonBlankEntryIgnoringCase() {
            var form = new frmMain();
            Assert.False(form.isFiltered(root + "private/x.html"));   // no filter at all
            SetFilter(form, "news,,PRIVATE");
            // Matching ignores case, so "PRIVATE" matches "private/x.html".
            Assert.True(form.isFiltered(root + "private/x.html"));
            Assert.False(form.isFiltered(root + "public/x.html"));    // the blank entry matches nothing
        }
    }
}
