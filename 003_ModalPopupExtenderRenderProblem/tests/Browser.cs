using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;

namespace ModalPopupExtenderRenderProblem.Tests
{
    /// <summary>
    /// A browser without script against the site that host/start.sh serves: keeps cookies, follows
    /// redirects, and posts a page's form back with its hidden fields, as a button click does.
    /// </summary>
    public class Browser
    {
        public static readonly Uri Site = new Uri("http://127.0.0.1:8093/");
        private readonly CookieContainer _cookies = new CookieContainer();
        private readonly HttpClient _client;

        public Browser()
        {
            _client = new HttpClient(new HttpClientHandler { CookieContainer = _cookies });
        }

        public string Page { get; private set; }
        public Uri Address { get; private set; }

        // Mono names the forms authentication cookie .MONOAUTH.
        public bool LoggedIn => _cookies.GetCookies(Site)[".MONOAUTH"] != null;

        public string Get(string path)
        {
            return Load(_client.GetAsync(new Uri(Site, path)).Result);
        }

        /// <summary>
        /// Posts the form with every input of the page, the clicked button and the given fields;
        /// a field is named by the end of its name, e.g. "UserName", a button by a part of its name.
        /// </summary>
        public string Click(string button, params string[] fields)
        {
            var form = new Dictionary<string, string>();
            foreach (Match input in Regex.Matches(Page, "<input[^>]*>"))
            {
                string name = Attribute(input.Value, "name"), type = Attribute(input.Value, "type");
                if (name != null && type != "submit" && type != "image")
                    form[name] = Attribute(input.Value, "value") ?? "";
            }
            string clicked = Regex.Match(Page, "name=\"([^\"]*" + Regex.Escape(button) + "[^\"]*)\"").Groups[1].Value;
            form[clicked] = "clicked";
            for (int i = 0; i < fields.Length; i += 2)
                form[Regex.Match(Page, "name=\"([^\"]*" + Regex.Escape(fields[i]) + ")\"").Groups[1].Value] = fields[i + 1];
            string action = WebUtility.HtmlDecode(Attribute(Regex.Match(Page, "<form[^>]*>").Value, "action"));
            return Load(_client.PostAsync(new Uri(Address, action), new FormUrlEncodedContent(form)).Result);
        }

        public static string Attribute(string tag, string name)
        {
            Match m = Regex.Match(tag, "\\s" + name + "=\"([^\"]*)\"");
            return m.Success ? WebUtility.HtmlDecode(m.Groups[1].Value) : null;
        }

        private string Load(HttpResponseMessage response)
        {
            Address = response.RequestMessage.RequestUri;
            Page = response.Content.ReadAsStringAsync().Result;
            return Page;
        }
    }
}
