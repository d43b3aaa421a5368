/*
 * Puts a file and a nested folder into the FTP folder, then checks that OnlineUpdate.aspx answers
 * state -1 and copies nothing when the token is wrong or missing, and answers state 200 and copies
 * both into the site when given the page's token.
 */
using System.IO;
using Xunit;

namespace CDNAPI.Tests
{
    public class OnlineUpdateTests
    {
        [Fact]
        public void OnlyThePagesTokenBringsTheFtpFolderIntoTheSite()
        {
            Directory.CreateDirectory(Path.Combine(Site.FtpDir, "upFolder"));
            File.WriteAllText(Path.Combine(Site.FtpDir, "upFile.txt"), "new file");
            File.WriteAllText(Path.Combine(Site.FtpDir, "upFolder", "inner.txt"), "new inner file");

            Assert.Contains("\"state\":\"-1\"", Site.Text("/OnlineUpdate.aspx?token=wrong"));
            Assert.Contains("\"state\":\"-1\"", Site.Text("/OnlineUpdate.aspx"));
            Assert.False(File.Exists(Site.Path("upFile.txt")));
            Assert.False(Directory.Exists(Site.Path("upFolder")));

            Assert.Contains("\"state\":\"200\"", Site.Text("/OnlineUpdate.aspx?token=UPDATE_TOKEN_PLACEHOLDER"));
            Assert.Equal("new file", File.ReadAllText(Site.Path("upFile.txt")));
            Assert.Equal("new inner file", File.ReadAllText(Site.Path("upFolder/inner.txt")));
        }
    }
}
