/*
 * Calls single library functions through LibCall.aspx or directly on the clsWebsite, clsSearch and
 * clsConfig SQL builders, checking files changed on disk, response content types and the exact SQL
 * text returned.
 */
using System;
using System.IO;
using Xunit;

namespace CDNAPI.Tests
{
    public class LibraryCallTests
    {
        [Fact]
        public void ChangeImageMD5AppendsOneZeroByteToImagesOnly()
        {
            // Both files hold the same bytes, so any difference afterwards comes from the
            // extension alone.
            File.WriteAllBytes(Site.Path("photo.jpg"), new byte[] { 1, 2, 3 });
            File.WriteAllBytes(Site.Path("notes.txt"), new byte[] { 1, 2, 3 });

            Site.Text("/LibCall.aspx?call=ChangeImageMD5&arg=/photo.jpg");
            Site.Text("/LibCall.aspx?call=ChangeImageMD5&arg=/notes.txt");

            Assert.Equal(new byte[] { 1, 2, 3, 0 }, File.ReadAllBytes(Site.Path("photo.jpg")));
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Site.Path("notes.txt")));
        }

        [Theory]
        [InlineData("WriteImageContentType")]
        [InlineData("WriteContentType")]
        public void ContentTypeFollowsTheExtension(string call)
        {
            Func<string, string> typeOf = file =>
            {
                // Splitting on ';' drops any charset parameter, so only the media type is
                // compared.
                using (var response = Site.Get("/LibCall.aspx?call=" + call + "&arg=" + file))
                    return response.ContentType.Split(';')[0];
            };
            Assert.Equal("image/png", typeOf("/a.png"));
            Assert.Equal("text/xml", typeOf("/a.xml"));
            Assert.Equal("text/css", typeOf("/a.css"));
            // An extension outside png, xml and css falls back to text/html.
            Assert.Equal("text/html", typeOf("/a.txt"));
        }

        [Fact]
        public void WebsiteAndSearchSqlDropQuotesFromTheDomainAndDoubleThemElsewhere()
        {
            // The domain loses every single and double quote, other strings get single quotes
            // doubled and numbers are written bare; for example 'shop".test becomes shop.test and
            // 3'nx becomes 3''nx.
            Assert.Equal("insert into tb_website ([domain],[wsCenterServer],[wsDomainSys],[wsID],[wsServer]) values('shop.test',2,'o''shop',7,'3''nx')",
                clsWebsite.insert_sql("'shop\".test", 2, "o'shop", 7, "3'nx"));
            Assert.Equal("select * from tb_website where [domain]='shop.test'", clsWebsite.select_sql("shop'.test"));
            // A null string field is written as an empty quoted value.
            Assert.Equal("update tb_website set [wsCenterServer]=2,[wsDomainSys]='o''shop',[wsID]=7,[wsServer]='' where [domain]='shop.test'",
                clsWebsite.update_sql("shop.test\"", 2, "o'shop", 7, null));

            Assert.Equal("insert into tb_search ([domain],[wsCenterServer],[wsDomainSys],[wsID],[wsServer]) values('shop.test',2,'',7,'3''nx')",
                clsSearch.insert_sql("'shop.test'", 2, null, 7, "3'nx"));
            Assert.Equal("select * from tb_search where [domain]='shop.test'", clsSearch.select_sql("\"shop.test\""));
            Assert.Equal("update tb_search set [wsCenterServer]=2,[wsDomainSys]='o''shop',[wsID]=7,[wsServer]='3''nx' where [domain]='shop.test'",
                clsSearch.update_sql("shop'.test", 2, "o'shop", 7, "3'nx"));
            Assert.Equal("select * from tb_search", clsSearch.GetList());
        }

        [Fact]
        public void ConfigSql()
        {
            Assert.Equal("delete from tb_website", clsConfig.reset_2());
            Assert.Equal("delete from tb_search", clsConfig.reset_3());
            // reset_sql writes a fixed date on config row 1, while update_sql below writes the
            // current local time.
            Assert.Equal("update tb_config set [lastUpDate]='2000-1-1' where [id]=1", clsConfig.reset_sql());
            Assert.Equal("select [lastUpDate] from tb_config where [id]=1", clsConfig.select_sql());
            var update = clsConfig.update_sql();
            Assert.StartsWith("update tb_config set [lastUpDate]='", update);
            Assert.EndsWith("' where [id]=1", update);
            // The time sits between the first pair of single quotes; parsing it and requiring it
            // within the last minute shows it is the present time.
            var written = DateTime.Parse(update.Split('\'')[1]);
            Assert.InRange(written, DateTime.Now.AddMinutes(-1), DateTime.Now);
        }
    }
}
