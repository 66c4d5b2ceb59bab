/*
 * Drives the running site end to end through Browser. It fetches pages, clicks buttons by posting
 * the form back, then inspects the returned HTML, the final address after redirects and the
 * authentication cookie. The message box test follows the popup from hidden to open to closed
 * across postbacks. The account tests register, log in and change passwords under random user
 * names, so reruns against the same membership store do not collide.
 */
using System;
using System.Text.RegularExpressions;
using Xunit;

namespace ModalPopupExtenderRenderProblem.Tests
{
    public class SiteTests
    {
        /// <summary>
        /// Finds the opening div with exactly this id and returns its style attribute. A missing
        /// div gives an empty match, so the result is null.
        /// </summary>
        private static string Style(string page, string id)
        {
            return Browser.Attribute(Regex.Match(page, "<div id=\"" + id + "\"[^>]*>").Value, "style");
        }

        [Fact]
        public void ShowMessageOpensTheBoxWithOnlyOkAndOkClosesIt()
        {
            var browser = new Browser();
            string page = browser.Get("ModalPopupExtenderTest.aspx");
            Assert.Contains("display:none", Style(page, "MessageBox_MessageBoxPanel"));

            page = browser.Click("ShowMessageButton");
            Assert.Contains("display:block", Style(page, "MessageBox_MessageBoxPanel"));
            Assert.Contains("MessageBox_MessageBoxPopupExtender_backgroundElement", page);
            Assert.Contains("id=\"MessageBox_lbHeader\" style=\"font-weight:bold;\">This is the messagebox.</span>", page);
            Assert.Contains("id=\"MessageBox_lbBody\">Hello and good luck</span>", page);
            Assert.Contains("MessageBox$OKButton", page);
            Assert.DoesNotContain("MessageBox$CancelButton", page);
            Assert.DoesNotContain("MessageBox$YesButton", page);
            Assert.DoesNotContain("MessageBox$NoButton", page);
            // The page carries a hidden status input whose value must parse as a date in the
            // current culture.
            string status = Browser.Attribute(Regex.Match(page, "<input[^>]*name=\"status\"[^>]*>").Value, "value");
            Assert.True(DateTime.TryParse(status, out _), status);

            page = browser.Click("OKButton");
            Assert.Contains("display:none", Style(page, "MessageBox_MessageBoxPanel"));
            Assert.DoesNotContain("_backgroundElement", page);
        }

        [Fact]
        public void HomeAndAboutRenderThroughTheMasterPage()
        {
            var browser = new Browser();
            foreach (string path in new[] { "", "About.aspx" })
            {
                string page = browser.Get(path);
                // Both pages render the same header links from the master page. The ctl00_ prefix
                // comes from the master page's naming container.
                Assert.Contains("<a id=\"ctl00_HeadHomeLink\" href=\"./\">Home</a>", page);
                Assert.Contains("<a id=\"ctl00_HeadAboutLink\" href=\"About.aspx\">About</a>", page);
                Assert.Contains("<a href=\"Account/Login.aspx\">Log In</a>", page);
            }
            // browser.Page still holds the last page fetched, About.aspx.
            Assert.Contains("<h2>About</h2>", browser.Page);
        }

        private static string Register(Browser browser, string user, string returnUrl)
        {
            browser.Get("Account/Register.aspx?ReturnUrl=" + Uri.EscapeDataString(returnUrl));
            // Fields are matched by the end of their full name. "$Password" keeps the match off
            // ConfirmPassword, whose name also ends in Password.
            return browser.Click("StepNextButton", "UserName", user, "$Password", "secret1", "ConfirmPassword", "secret1", "Email", user + "@example.com");
        }

        [Fact]
        public void RegisterLogsTheNewUserInAndFollowsOnlyALocalReturnUrl()
        {
            // Eight hex digits of a new GUID make it unlikely that the user name already exists.
            string user = "user" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var browser = new Browser();
            Register(browser, user, "/About.aspx");
            Assert.True(browser.LoggedIn);
            Assert.Equal("/About.aspx", browser.Address.AbsolutePath);
            Assert.Contains(user, browser.Page);

            var other = new Browser();
            // A return URL starting with // names another host. The site must ignore it and land
            // on its root, which the next line checks as the full site address.
            Register(other, user + "x", "//elsewhere.example/");
            Assert.Equal(Browser.Site, other.Address);

            // Registering the first user's name again keeps the wizard on its page and shows the
            // duplicate-name message.
            string page = Register(new Browser(), user, "/");
            Assert.Contains("Please enter a different user name.", page);
        }

        [Fact]
        public void LogInRefusesAWrongPasswordAndTakesTheRightOne()
        {
            string user = "user" + Guid.NewGuid().ToString("N").Substring(0, 8);
            Register(new Browser(), user, "/");
            var browser = new Browser();
            string page = browser.Get("Account/Login.aspx?ReturnUrl=%2fAbout.aspx");
            // The login page carries ReturnUrl on to its Register link.
            Assert.Contains("href=\"Register.aspx?ReturnUrl=%2fAbout.aspx\">Register</a>", page);

            page = browser.Click("LoginButton", "UserName", user, "Password", "wrong1");
            Assert.Contains("Your login attempt was not successful.", page);
            Assert.False(browser.LoggedIn);

            browser.Click("LoginButton", "UserName", user, "Password", "secret1");
            Assert.True(browser.LoggedIn);
            Assert.Equal("/About.aspx", browser.Address.AbsolutePath);
        }

        [Fact]
        public void ChangePasswordIsForLoggedInUsersOnly()
        {
            var anonymous = new Browser();
            // An anonymous request is redirected to the login page, with the requested path as
            // ReturnUrl.
            anonymous.Get("Account/ChangePassword.aspx");
            Assert.Equal("/Account/Login.aspx", anonymous.Address.AbsolutePath);
            Assert.Contains("ReturnUrl=%2fAccount%2fChangePassword.aspx", anonymous.Address.Query);

            string user = "user" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var browser = new Browser();
            Register(browser, user, "/");
            browser.Get("Account/ChangePassword.aspx");
            browser.Click("ChangePasswordPushButton", "CurrentPassword", "secret1", "NewPassword", "secret2", "ConfirmNewPassword", "secret2");
            // Mono's ChangePassword shows its success view; its Continue button goes on.
            browser.Click("ContinuePushButton");
            Assert.Equal("/Account/ChangePasswordSuccess.aspx", browser.Address.AbsolutePath);
        }
    }
}
