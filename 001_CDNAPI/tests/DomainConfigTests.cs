/*
 * Drives the site's ApiPage and LibCall pages over HTTP against a tab-separated sites file, then
 * checks the per-domain XML configs written to the site's system folder. Most tests first call
 * delalldic so configs left by earlier tests can't decide the result, then SetSites, then updic or
 * RunAPI, and read the outcome through Site.Config or the returned text.
 */
using System;
using System.IO;
using System.Net;
using Xunit;

namespace CDNAPI.Tests
{
    public class DomainConfigTests
    {
        /// <summary>
        /// Offsets that Site.Changed subtracts from the current time: zero marks a site as just
        /// changed, three days marks one that updic skips.
        /// </summary>
        static readonly TimeSpan Now = TimeSpan.Zero;
        static readonly TimeSpan LongAgo = TimeSpan.FromDays(3);

        [Fact]
        public void UpdicFetchesOnlyTheSitesChangedLately()
        {
            Site.Text("/ApiPage.aspx?op=delalldic");
            // The first row fills its tag and all six domain columns, so updic must write seven
            // configs; the second row has only a main domain and an old change time.
            Site.SetSites(
                "11\t4\t3_i_nx\tshop\tshop.test\twww.shop.test\tb2.shop.test\tb3.shop.test\tm.shop.test\tm2.shop.test\t" + Site.Changed(Now),
                "12\t5\t2_i_lt\told\told.test\t\t\t\t\t\t" + Site.Changed(LongAgo));

            Assert.Equal("测试接口成功！", Site.Text("/ApiPage.aspx"));
            Assert.Equal("1", Site.Text("/ApiPage.aspx?op=updic"));

            // Each of the seven names gets its own file, keyed by that name's hash, yet all carry
            // the same site fields.
            foreach (var domain in new[] { "shop", "shop.test", "www.shop.test", "b2.shop.test", "b3.shop.test", "m.shop.test", "m2.shop.test" })
            {
                var config = Site.Config(domain);
                Assert.Equal(domain, config.SelectSingleNode("root/domain").InnerText);
                Assert.Equal("4", config.SelectSingleNode("root/wsCenterServer").InnerText);
                Assert.Equal("shop", config.SelectSingleNode("root/wsDomainSys").InnerText);
                Assert.Equal("11", config.SelectSingleNode("root/wsID").InnerText);
                Assert.Equal("3_i_nx", config.SelectSingleNode("root/wsServer").InnerText);
            }
            Assert.False(File.Exists(Site.ConfigFile("old.test")));
        }

        [Fact]
        public void DelalldicDropsTheSystemFolder()
        {
            Directory.CreateDirectory(Site.Path("system"));
            File.WriteAllText(Site.ConfigFile("gone.test"), "<root />");

            Assert.Equal("1", Site.Text("/ApiPage.aspx?op=delalldic"));
            Assert.False(Directory.Exists(Site.Path("system")));
        }

        [Fact]
        public void GetcachedirGivesTheCachePath()
        {
            // Both sides go through GetFullPath so separator or relative-segment differences don't
            // fail the comparison.
            Assert.Equal(Path.GetFullPath(Site.Path("cache")), Path.GetFullPath(Site.Text("/ApiPage.aspx?op=getcachedir")));
        }

        [Fact]
        public void SystemListShowsTheCachedDomainsLessThoseHoldingWeb()
        {
            Site.Text("/ApiPage.aspx?op=delalldic");
            Site.SetSites("21\t1\t3_i_nx\tlisted\twebsite.test\t\t\t\t\t\t" + Site.Changed(Now));
            Site.Text("/ApiPage.aspx?op=updic");

            // The tag shows as element text, while the site's domain stays off the page.
            var list = Site.Text("/systemList.aspx");
            Assert.Contains(">listed<", list);
            Assert.DoesNotContain("website.test", list);
        }

        [Fact]
        public void RunApiNamesTheSitesDomainsFromItsConfig()
        {
            Site.Text("/ApiPage.aspx?op=delalldic");
            Site.SetSites("31\t6\t3_i_nx\tshop\tshop.test\t\t\t\t\t\t" + Site.Changed(LongAgo));

            Assert.Equal("Welcome to API! API Test is OK.", Site.Text("/LibCall.aspx?call=RunAPI&arg=apitest"));
            // With center server 6, the system domain is the tag, a 'd' and that number;
            // getsysmanage gives the same with 'm'.
            Assert.Equal("shop.d6.cdnhost.example", Site.Text("/LibCall.aspx?call=RunAPI&arg=getsysdomain:shop.test"));
            // The config is fetched once; later calls read it from /system/.
            Site.SetSites("31\t8\t3_i_nx\tshop\tshop.test\t\t\t\t\t\t" + Site.Changed(LongAgo));
            // Still 6, not the 8 now in the sites file, because the call above cached shop.test's
            // config.
            Assert.Equal("shop.m6.cdnhost.example", Site.Text("/LibCall.aspx?call=RunAPI&arg=getsysmanage:shop.test"));
            Assert.Equal("shop", Site.Text("/LibCall.aspx?call=RunAPI&arg=getdomaintag:shop.test"));
            // Asked by a system-style name, the answer carries 8 from the sites file, not the
            // cached 6 or the 7 in the name.
            Assert.Equal("shop.d8.cdnhost.example", Site.Text("/LibCall.aspx?call=RunAPI&arg=getsysdomain:shop.d7.cdnhost.example"));
        }

        [Fact]
        public void RunApiEndsAnUnknownDomainWithBadRequest()
        {
            Site.SetSites();
            HttpStatusCode status;
            Assert.Contains("<h1>Bad Request</h1>", Site.Text("/LibCall.aspx?call=RunAPI&arg=getsysdomain:nobody.test", out status));
            Assert.Equal(HttpStatusCode.NotFound, status);

            // A sites file without even a header line must fail the same way as one holding only
            // the header.
            File.WriteAllText(Environment.GetEnvironmentVariable("CDN_SITES_FILE"), "");
            Assert.Contains("<h1>Bad Request</h1>", Site.Text("/LibCall.aspx?call=RunAPI&arg=getsysdomain:nobody.test", out status));
            Assert.Equal(HttpStatusCode.NotFound, status);
        }
    }
}
