/*
 * Checks that Form1.RegistryDecode returns what Panel.Program.Stored encoded only when it gets the
 * same PC id, and an empty string for another PC's value, an empty value or plain text.
 */
using Xunit;

namespace RalvoRioTests
{
    /// <summary>Form1.RegistryDecode on the USERID/USERPASSWORD form the panel stand-in stores.</summary>
    public class RegistryDecodeTests
    {
        [Theory]
        [InlineData("user004", true, "user004")]
        [InlineData("5ebe2294ecd0e0f08eab7690d2a6ee69", true, "5ebe2294ecd0e0f08eab7690d2a6ee69")]
        [InlineData("user004", false, "")]          // stored for another PC
        [InlineData("", false, "")]
        public void DecodesWhatThePanelStored(string value, bool samePc, string expected)
        {
            string pcid = Panel.Program.PcId();
            // An empty value stays empty without encoding; the other-PC case encodes with a
            // different fixed id.
            string stored = value == "" ? "" : Panel.Program.Stored(value, samePc ? pcid : "0123456789ABCDEF");

            RalvoRio.Form1 form = new RalvoRio.Form1();
            Assert.Equal(expected, Reflect.Call(form, "RegistryDecode", pcid, stored));
        }

        [Fact]
        public void PlainTextIsNotDecoded()
        {
            RalvoRio.Form1 form = new RalvoRio.Form1();
            Assert.Equal("", Reflect.Call(form, "RegistryDecode", Panel.Program.PcId(), "user004"));
        }
    }
}
