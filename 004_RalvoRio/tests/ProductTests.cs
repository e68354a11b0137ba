using System;
using System.Windows.Forms;
using Xunit;

namespace RalvoRioTests
{
    /// <summary>
    /// The product lookup (HKLM Product value whose folder is the program's) and the per-user key it
    /// leads to, in Form1 and in obsaZaDLL's PublicFunction, which 002 uses: both must agree.
    /// </summary>
    [Collection("registry")]
    public class ProductTests
    {
        [Theory]
        [InlineData(false, false, true)]
        [InlineData(true, true, true)]      // upper case with a trailing "\" is the same folder
        [InlineData(false, false, false)]   // another product's folder: the base key stays
        public void ProductEntryOfTheProgramFolder_NamesTheUserKey(bool upperCase, bool trailingBackslash, bool ownFolder)
        {
            using (SignedInProduct product = new SignedInProduct())
            {
                string folder = ownFolder ? Application.StartupPath : product.Root;
                if (upperCase) folder = folder.ToUpperInvariant();
                if (trailingBackslash) folder += "\\";
                Panel.Program.SignIn(product.Name, folder, "work004", "Full 004", SignedInProduct.Account, SignedInProduct.Password, product.SyncFolder, "https://127.0.0.1:9");

                RalvoRio.Form1 form = new RalvoRio.Form1();
                Reflect.Call(form, "GetWorkIDInfo");
                string userKey = (string)Reflect.Call(form, "GetRealProductCurrentUserRegPath", @"Software\OBSAZA\OmniStore\LorraVel\" + SignedInProduct.Account);
                obsaZaDLL.PublicFunction pf = obsaZaDLL.PublicFunction.GetPF("200809170900", Application.StartupPath);

                if (ownFolder)
                {
                    Assert.Equal(product.Name, Reflect.Get(form, "strProductName"));
                    Assert.Equal("work004", Reflect.Get(form, "strWorkID"));
                    Assert.Equal("Full 004", Reflect.Get(form, "strProductFullName"));
                    Assert.Equal(@"software\obsaza\omnistore\" + product.Name + @"\" + SignedInProduct.Account, userKey);
                }
                else
                {
                    Assert.NotEqual(product.Name, Reflect.Get(form, "strProductName"));
                    Assert.NotEqual(product.Name, pf.ProductName);
                }
                Assert.Equal(userKey, pf.GetRealProductCurrentUserRegPath(@"Software\OBSAZA\OmniStore\LorraVel\" + SignedInProduct.Account));
            }
        }
    }
}
