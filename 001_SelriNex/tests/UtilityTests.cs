/*
 * xUnit facts that call the SelriNex utilities directly. They cover log cleanup by age, rewriting
 * and appending of the config file, the fallbacks taken where platform features are absent,
 * centred text drawing, and Unix timestamp conversion. The Repo helpers from the test support
 * supply the scratch folder and answer the message box that InitWoW shows.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SelriNex.Data;
using SelriNex.Utility;
using Xunit;

namespace SelriNexTests
{
    /// <summary>
    /// The utilities a caller uses, as it calls them.
    /// </summary>
    public class UtilityTests
    {
        [Fact]
        public void DeleteOldLogRemovesTheOldFilesOnly()
        {
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "asushomecloud");
            Directory.CreateDirectory(Path.Combine(folder, "natnl"));
            string[] files = { Path.Combine(folder, "old.log"), Path.Combine(folder, "natnl", "old.log"), Path.Combine(folder, "recent.log"), Path.Combine(folder, "natnl", "recent.log") };
            foreach (string file in files)
            {
                File.WriteAllText(file, "log");
            }
            // Two files, one in the folder and one in natnl, are dated nine days back, beyond the
            // seven-day limit. The others keep the current time, so the expected flags follow the
            // order of files.
            File.SetLastWriteTime(files[0], DateTime.Now.AddDays(-9));
            File.SetLastWriteTime(files[1], DateTime.Now.AddDays(-9));
            try
            {
                Assert.True(FileTool.DeleteOldLog(7));
                Assert.Equal(new[] { false, false, true, true }, files.Select(File.Exists));
            }
            finally
            {
                // File.Delete does not throw for a file that is already gone, so the files the
                // tested call removed are deleted without error.
                Array.ForEach(files, File.Delete);
            }
        }

        [Fact]
        public void OmnistoreConfigFileIsRewrittenOrAppended()
        {
            ClientProfile cp = new ClientProfile { OMNISTOREConfigFile = Path.Combine(Repo.Scratch, "omnistore", "HomeBox.cfg") };
            // As the expected text shows, true replaces the file and false appends with no line
            // break of its own, so CreateConfigNewLine supplies the one between a=1 and b=2.
            OMNISTORE.CreateConfig("a=1", true, cp);
            OMNISTORE.CreateConfigNewLine(cp);
            OMNISTORE.CreateConfig("b=2", false, cp);
            Assert.Equal("a=1" + Environment.NewLine + "b=2", File.ReadAllText(cp.OMNISTOREConfigFile));

            OMNISTORE.CreateConfig("c=3", true, cp);
            Assert.Equal("c=3", File.ReadAllText(cp.OMNISTOREConfigFile));
        }

        /// <summary>
        /// Mono has no WMI, services or wake-on-WAN DLL, and the local drive isn't installed: each
        /// call takes the code's own way out.
        /// </summary>
        [Fact]
        public void WhatMonoLacksTakesTheCodesOwnWayOut()
        {
            Assert.Empty(Drives.GetDrives());
            Assert.Equal(new[] { false, false, false, false }, new[] { OMNISTORE.checkrunApache(), OMNISTORE.checkstopApache(), OMNISTORE.checkrunSQL(), OMNISTORE.checkstopSQL() });
            Assert.False(WOW.CheckWoWAdapterExist());
            // InitWoW shows a message box, so it runs inside Repo.Answering, whose helper thread
            // closes open forms.
            Assert.False(Repo.Answering(() => WOW.InitWoW()));
            Assert.False(LocalDriver.run("u1", "pw", new ClientProfile(), new Log("SelriNexTests.log")));
        }

        [Fact]
        public void PictureBoxTextIsCentred()
        {
            using (Bitmap image = new Bitmap(200, 40))
            using (PictureBox box = new PictureBox { Image = image })
            using (Graphics graphics = Graphics.FromImage(image))
            {
                graphics.Clear(Color.White);
                UI.pictureBox_Paint(box, new PaintEventArgs(graphics, new Rectangle(0, 0, 200, 40)), "HomeCloud", Brushes.Black);
                graphics.Flush();

                // An inked column is one with any pixel whose red component is below 128. The text
                // counts as centred when the left margin and the right margin (199 minus the last
                // column) differ by at most 3. For example, columns 60 to 141 give 60 against 58,
                // a difference of 2.
                int[] inked = Enumerable.Range(0, 200).Where(x => Enumerable.Range(0, 40).Any(y => image.GetPixel(x, y).R < 128)).ToArray();
                Assert.NotEmpty(inked);
                Assert.InRange(inked.First() - (199 - inked.Last()), -3, 3);
            }
        }

        [Fact]
        public void TimestampsAreUnixSecondsOfLocalTimes()
        {
            // The UTC moment built here is Unix second 1700000000. Converting it to local time
            // lets both directions hold in any time zone.
            DateTime local = new DateTime(2023, 11, 14, 22, 13, 20, DateTimeKind.Utc).ToLocalTime();
            Assert.Equal(1700000000, Times.GetTimestamp(local));
            Assert.Equal(local, Times.ConvertTimestamp2Datetime(1700000000));
        }
    }
}
