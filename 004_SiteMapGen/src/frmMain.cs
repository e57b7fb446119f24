/*
 * Crawls one site breadth first into a sitemap. A queue holds the pages to fetch and a set holds
 * every URL ever queued, so each URL is fetched at most once. Each fetched page is appended to the
 * strXML field and its same-site links are queued. Only when the queue empties is the XML closed
 * and handed to the Set helpers.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;

namespace SiteMapGen {
    public partial class frmMain {

        // crawls the site in txtURL, following the links that stay on that site, and builds the sitemap in strXML
        private void Run_Spider() {
            string strStart = Strings.Trim(txtURL.Text);
            Uri startURI = null;
            Queue<Uri> queURL = new Queue<Uri>();
            HashSet<string> seenURL = new HashSet<string>();
            long lngTotal = 0;

            strXML = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + Constants.vbCrLf + "<urlset xmlns=\"http://www.sitemaps.org/schemas/sitemap/0.9\">" + Constants.vbCrLf;

            if (strStart != "" && Strings.InStr(strStart, "://") == 0) {
                strStart = "http://" + strStart;
            }
            if (Uri.TryCreate(strStart, UriKind.Absolute, out startURI) && (startURI.Scheme == Uri.UriSchemeHttp || startURI.Scheme == Uri.UriSchemeHttps)) {
                // GetLeftPart(Query) drops any fragment, so "page#top" and "page" share one key in
                // the seen set.
                startURI = new Uri(startURI.GetLeftPart(UriPartial.Query));
                queURL.Enqueue(startURI);
                seenURL.Add(startURI.AbsoluteUri);
            }

            while (queURL.Count > 0) {
                Uri pageURI = queURL.Dequeue();
                string strPage = "";
                Uri baseURI = pageURI;

                // pages matching the exclusion filter are neither listed nor followed
                if (isFiltered(pageURI.AbsoluteUri)) {
                    continue;
                }

                HttpWebRequest objRequest = null;
                try {
                    objRequest = (HttpWebRequest)WebRequest.Create(pageURI);
                    objRequest.UserAgent = "SiteMapGen";
                    using (HttpWebResponse objResponse = (HttpWebResponse)objRequest.GetResponse()) {
                        // Relative links are resolved against the final address after any
                        // redirect, while the sitemap lists the requested URL.
                        baseURI = objResponse.ResponseUri;
                        // Non-HTML pages are still listed but add no links, because strPage stays
                        // empty.
                        if (Strings.InStr(objResponse.ContentType, "html", CompareMethod.Text) > 0) {
                            using (var objReader = new System.IO.StreamReader(objResponse.GetResponseStream())) {
                                strPage = objReader.ReadToEnd();
                            }
                        }
                    }
                }
                catch (Exception ex) {
                    objRequest?.Abort();   // frees the site's connection a request ended by Stop Extract (th.Abort()) still holds
                    continue;   // pages that cannot be fetched are left out of the sitemap
                }

                lngTotal = lngTotal + 1;
                SetAddSuccess(pageURI.AbsoluteUri);
                SetText(lngTotal.ToString());
                // Escape turns "&" into "&amp;", so "c.html?p=1&q=2" is written as
                // "c.html?p=1&amp;q=2".
                strXML = strXML + "  <url><loc>" + System.Security.SecurityElement.Escape(pageURI.AbsoluteUri) + "</loc></url>" + Constants.vbCrLf;

                // queues every link on the page that stays on the same site
                foreach (Match objMatch in Regex.Matches(strPage, @"<a\s[^>]*?href\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)) {
                    // Only the group for the quote style actually used is non-empty. HtmlDecode
                    // then turns "&amp;" into "&".
                    string strLink = WebUtility.HtmlDecode(objMatch.Groups[1].Value + objMatch.Groups[2].Value + objMatch.Groups[3].Value);
                    Uri linkURI = null;
                    // Off-site hosts and schemes such as mailto are dropped, and the host
                    // comparison ignores case.
                    if (Uri.TryCreate(baseURI, Strings.Trim(strLink), out linkURI) && linkURI.Scheme == startURI.Scheme && Strings.LCase(linkURI.Authority) == Strings.LCase(startURI.Authority)) {
                        linkURI = new Uri(linkURI.GetLeftPart(UriPartial.Query));
                        // Add returns false for a URL already seen, so links back to earlier pages
                        // are not queued again.
                        if (seenURL.Add(linkURI.AbsoluteUri)) {
                            queURL.Enqueue(linkURI);
                        }
                    }
                }
            }

            SetXMLText(strXML + "</urlset>");
            SetViewEnable(true);
            SetURLEnable(true);
            SetExtracgButtonText("Extract URL's");
        }
    }
}
