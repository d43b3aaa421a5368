/*
 * Exercises SetCache.aspx, which removes domain configs from the system folder and cache folders,
 * chosen either by query parameters or by the request's Host header. The constructor, run by xUnit
 * before each test, clears every config with delalldic and gives the sites file two sites changed
 * three days ago, so configs appear only when a request fetches them.
 */
using System;
using System.IO;
using System.Net;
using System.Threading;
using Xunit;

namespace CDNAPI.Tests
{
    public class SetCacheTests
    {
        /// <summary>
        /// Computed once, when the class is first used, so every test shares the same timestamp.
        /// </summary>
        static readonly string LongAgo = Site.Changed(TimeSpan.FromDays(3));

        public SetCacheTests()
        {
            Site.Text("/ApiPage.aspx?op=delalldic");
            Site.SetSites(
                "41\t1\t3_i_nx\tname\tname.test\t\t\t\t\t\t" + LongAgo,
                "42\t2\t3_i_nx\tother\tother.test\t\t\t\t\t\t" + LongAgo);
        }

        [Fact]
        public void DropsTheNamedDomainsConfigAndCache()
        {
            // Fetches other.test's config into the system folder so there is something to drop.
            Site.Text("/LibCall.aspx?call=RunAPI&arg=getdomaintag:other.test");
            Directory.CreateDirectory(Site.CacheFolder("other.test"));

            // The request comes as name.test, which gets its own config fetched; only the domain
            // named in s loses its config and cache folder.
            Assert.EndsWith("更新成功！", Site.Text("/SetCache.aspx?op=d&s=other.test", "name.test"));
            Assert.False(File.Exists(Site.ConfigFile("other.test")));
            Assert.False(Directory.Exists(Site.CacheFolder("other.test")));
            Assert.True(File.Exists(Site.ConfigFile("name.test")));
        }

        [Fact]
        public void DropsFoldersAndFilesOnlyUnderTheCacheRoots()
        {
            Directory.CreateDirectory(Site.Path("uFile/old"));
            Directory.CreateDirectory(Site.Path("cache"));
            Directory.CreateDirectory(Site.Path("keep"));
            File.WriteAllText(Site.Path("cache/page.html"), "");
            File.WriteAllText(Site.Path("x"), "");
            File.WriteAllText(Site.Path("bin/keep.txt"), "");

            // d lists folders and f lists files; only /uFile/old/ and /cache/page.html lie under
            // cache roots, while /keep/, a path climbing above the root and a file in bin must
            // survive.
            Site.Text("/SetCache.aspx?op=d&d=/uFile/old/,/keep/&f=/cache/page.html,../x,/bin/keep.txt", "name.test");

            Assert.False(Directory.Exists(Site.Path("uFile/old")));
            Assert.False(File.Exists(Site.Path("cache/page.html")));
            Assert.True(Directory.Exists(Site.Path("keep")));
            Assert.True(File.Exists(Site.Path("x")));
            Assert.True(File.Exists(Site.Path("bin/keep.txt")));
        }

        [Fact]
        public void WithoutOpRenewsTheAskingHostsConfigAndDropsItsCache()
        {
            // Caches the tag's config with center server 1 before the sites file moves it to 9.
            Site.Text("/LibCall.aspx?call=RunAPI&arg=getdomaintag:name");
            Directory.CreateDirectory(Site.CacheFolder("name"));
            Site.SetSites("41\t9\t3_i_nx\tname\tname.test\t\t\t\t\t\t" + LongAgo);

            // A system-style host built from the tag renews that site's config from the sites file
            // and drops its cache folder.
            Assert.EndsWith("更新成功！", Site.Text("/SetCache.aspx", "name.d3.cdnhost.example"));
            Assert.Equal("9", Site.Config("name").SelectSingleNode("root/wsCenterServer").InnerText);
            Assert.False(Directory.Exists(Site.CacheFolder("name")));
        }

        [Fact]
        public void FetchesTheAskingHostsPageOnEveryCall()
        {
            // The site's domain is a loopback address, so the listener below receives the page
            // fetches SetCache makes for it.
            Site.SetSites("43\t1\t3_i_nx\tlocal\t127.0.0.2\t\t\t\t\t\t" + LongAgo);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.2:80/");
            listener.Start();
            var fetches = 0;
            // A background thread can't keep the test process alive; Stop in the finally block
            // makes GetContext throw, which ends the loop.
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var context = listener.GetContext();
                        // Interlocked because the count is read on the test thread.
                        Interlocked.Increment(ref fetches);
                        context.Response.Close(new byte[] { 111, 107 }, false);
                    }
                }
                catch (Exception) { } // the listener stopped
            }) { IsBackground = true }.Start();
            try
            {
                for (int i = 0; i < 3; i++)
                    Assert.EndsWith("更新成功！", Site.Text("/SetCache.aspx", "127.0.0.2"));
                // Three calls, three fetches: the page is fetched on every call rather than once.
                Assert.Equal(3, fetches);
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void AnUnknownHostGetsBadRequest()
        {
            HttpStatusCode status;
            Assert.Contains("<h1>Bad Request</h1>", Site.Text("/SetCache.aspx", out status, "nobody.test"));
            Assert.Equal(HttpStatusCode.NotFound, status);
        }
    }
}
