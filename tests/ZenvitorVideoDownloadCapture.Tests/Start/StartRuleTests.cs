/*
 * Checks, for several app type strings, the static rules the start and trial steps read: license
 * codes only, accounts, the registration entry, the store button's place and the purchase link.
 * Every change lands in process-wide static state, so Dispose after each test sets the type back
 * to empty.
 */
using System;
using System.Drawing;
using Xunit;
using Zenvitor.CommUtilities;
using Zenvitor.VideoDownloadCapture;

namespace Zenvitor.Tests.Start
{
    /// <summary>
    /// The rules the start and trial jobs rest on, per app type and account state.
    /// </summary>
    public class StartRuleTests : IDisposable
    {
        /// <summary>
        /// The account is set up again after the type changes, so its flags follow the new type.
        /// </summary>
        private static void UseAppType(string appType)
        {
            AppSettings.SetAppType(appType);
            Account.Initialize(null);
        }

        public void Dispose()
        {
            UseAppType("");
        }

        [Theory]
        [InlineData("", false)]
        [InlineData("elrorix", true)]
        [InlineData("vol-reseller", true)]
        [InlineData("vol-velredex-win", false)]
        public void OnlyLicenseCodeFollowsAppType(string appType, bool expected)
        {
            // Only the type is set here; OnlyLicenseCode is read without setting up the account
            // again.
            AppSettings.SetAppType(appType);
            Assert.Equal(expected, RegisterMgr.OnlyLicenseCode);
        }

        [Fact]
        public void AccountsAreOnUnlessLicenceCodesOnly()
        {
            UseAppType("");
            Assert.True(Account.UseAccount);
            Assert.False(Account.IsActived);
            Assert.False(Account.IsLogged);
            Assert.True(Account.IsExpired);
            Assert.Equal("", Account.Email);
            Assert.True(RegisterMgr.HasTrialLimited);
            Assert.False(RegisterMgr.ShowRegEntry);

            UseAppType("elrorix");
            // elrorix turns accounts off, so nothing expires, yet the trial limit still holds and
            // the registration entry shows.
            Assert.False(Account.UseAccount);
            Assert.False(Account.IsExpired);
            Assert.True(RegisterMgr.HasTrialLimited);
            Assert.True(RegisterMgr.ShowRegEntry);

            UseAppType("vol-velredex-jp");
            Assert.False(RegisterMgr.ShowRegEntry);
        }

        /// <summary>
        /// A subclass only to reach the header's protected button rectangles.
        /// </summary>
        private class Header : MainFrameForm
        {
            public Rectangle Apps { get { return GetAppsButtonRect(); } }
            public Rectangle Store { get { return GetStoreButtonRect(); } }
        }

        [Fact]
        public void StoreButtonSitsLeftOfAppsWhenTheAccountButtonIsHidden()
        {
            UseAppType("");
            var unlimited = typeof(Program).GetProperty("StartedByUnlimited");
            // Set back to false in finally, so later tests do not start with it set.
            unlimited.SetValue(null, true);
            try
            {
                using (var header = new Header { Width = 1000 })
                {
                    Assert.False(header.ShowAccountButton);
                    // Store sits a scaled 10 px gap before Apps, measured with Apps' width. At
                    // scale 1, with Apps at X 900 and 30 px wide, Store.X is 900 - 10 - 30 = 860.
                    Assert.Equal(header.Apps.X - DpiHelper.GetScaledValue(10, ScaleXY.X) - header.Apps.Width, header.Store.X);
                }
            }
            finally
            {
                unlimited.SetValue(null, false);
            }
        }

        [Fact]
        public void PurchaseUrlPerEdition()
        {
            UseAppType("elrorix");
            Assert.Equal("https://store.reseller.example/video-download", Urls.Purchase);

            UseAppType("vol-velredex-win");
            // Volume types add themselves and the short version to the store link; ixdador gets
            // the bare link.
            Assert.Equal(App.CommInfo.StoreUrl + "?vol-velredex-win&v=" + App.ShortVersion, Urls.Purchase);

            UseAppType("ixdador");
            Assert.Equal(App.CommInfo.StoreUrl, Urls.Purchase);

            UseAppType("");
            Assert.Equal(Urls.ZenvitorHome + "/store/video-download-capture.html?v=" + App.ShortVersion, Urls.Purchase);

            UseAppType("vol-reseller");
            Assert.Equal(App.CommInfo.StoreUrl + "?vol-reseller&v=" + App.ShortVersion, Urls.Purchase);
        }

        [Fact]
        public void LicenseComparerAndRegisterRefuseWrongCodes()
        {
            var comparer = new RegisterMgr.LicenseComparor();
            Assert.False(comparer.Compare("user@mail.example", "1234567890"));
            Assert.False(comparer.Compare("", "1234567890"));
            // A ten-digit code is refused for both addresses, and neither attempt leaves the
            // program registered.
            Assert.False(RegisterMgr.Register("user@mail.example", "1234567890"));
            Assert.False(RegisterMgr.Register("public01@vendor.example", "1234567890"));
            Assert.False(RegisterMgr.IsRegistered);
        }
    }
}
