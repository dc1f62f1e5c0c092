/*
 * Exercises the packaging page end to end over HTTP. Press fetches the page, posts it back with
 * its hidden fields, the chosen file checkboxes and fixed options, and returns the response HTML.
 * Status reads the result box from that HTML, and the tests follow the download link into the
 * package to check its entries and script lines.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;

namespace adnetaspcs1.tests
{
	//Drives the started site (SITE_URL, set by start.sh) over HTTP as a browser would.
	public class WebForm1Tests
	{
		private readonly Uri site = new Uri(Environment.GetEnvironmentVariable("SITE_URL") + "/adnetaspcs1/WebForm1.aspx");
		private readonly HttpClient client = new HttpClient();

		//Opens the page and posts it back with these files ticked, the full type and an install path.
		private string Press(params string[] ticked)
		{
			string page = client.GetStringAsync(site).Result;
			var form = new Dictionary<string, string>();
			// Hidden fields are sent back HTML-decoded so the server accepts the postback; the
			// regex expects the attributes in the order name, id, value.
			foreach (Match hidden in Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
				form[hidden.Groups[1].Value] = WebUtility.HtmlDecode(hidden.Groups[2].Value);
			foreach (string item in ticked)
				form[Regex.Match(page, "name=\"([^\"]*)\" value=\"" + item + "\"").Groups[1].Value] = item;
			form["PackageType"] = "Full";
			form["CustomPath"] = "/opt/myapp";
			form["Button1"] = "Build Package";
			return client.PostAsync(site, new FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result;
		}

		private static string Status(string page)
		{
			// The regex expects value before name; with no match the result is an empty string.
			return WebUtility.HtmlDecode(Regex.Match(page, "value=\"([^\"]*)\" name=\"ResultStatus\"").Groups[1].Value);
		}

		[Fact]
		public void PackagesTickedFilesWithScript()
		{
			string page = Press("text1.txt", "Doc2.rtf");
			Assert.Equal("SUCCESS", Status(page));
			string link = Regex.Match(page, "id=\"DownloadPackage\" href=\"([^\"]*)\"").Groups[1].Value;
			var package = new ZipArchive(new MemoryStream(client.GetByteArrayAsync(new Uri(site, link)).Result));
			var names = new List<string>();
			var script = new List<string>();
			foreach (ZipArchiveEntry entry in package.Entries)
			{
				// The .adx entry is the script; every other entry is a zipped file.
				if (entry.Name.EndsWith(".adx"))
					script.AddRange(new StreamReader(entry.Open()).ReadToEnd().Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries));
				else
					names.Add(entry.Name);
			}
			Assert.Equal(new[] { "text1.txt", "Doc2.rtf" }, names);
			// Script lines are element=value pairs: 0=0 is ADK_PKGTYPE set to ADPKG_FULL, and 203
			// is ADK_CUSTOMPATH.
			Assert.Contains("0=0", script);
			Assert.Contains("203=/opt/myapp", script);
		}

		[Fact]
		public void ReportsNothingZippedWithoutLink()
		{
			string page = Press();
			Assert.EndsWith(" More Info: <Nothing was zipped>", Status(page));
			Assert.DoesNotMatch("id=\"DownloadPackage\"[^>]*href", page);
		}
	}
}
