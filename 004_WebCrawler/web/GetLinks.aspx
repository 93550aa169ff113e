<%@ Page Language="C#" ContentType="text/plain" %>
<%@ Import Namespace="System.Collections.Generic" %>
<%@ Import Namespace="System.Net" %>
<%@ Import Namespace="System.Text.RegularExpressions" %>
<script runat="server">
	// Answers the WebCrawler client's Index: the host of each absolute http or https link in the
	// page at ?url=, each host once, one per line, as Parse splits them.
	protected override void Render(HtmlTextWriter writer)
	{
		string page;
		try
		{
			using (WebClient client = new WebClient())
				page = client.DownloadString(Request.QueryString["url"]);
		}
		catch (WebException)
		{
			// An empty answer with status 200 lets Parse clear its referer, so the crawl goes on.
			return;
		}

		List<string> hosts = new List<string>();
		foreach (Match link in Regex.Matches(page, @"href\s*=\s*[""']?([^""'\s>]+)", RegexOptions.IgnoreCase))
		{
			Uri uri;
			if (Uri.TryCreate(link.Groups[1].Value, UriKind.Absolute, out uri)
				&& (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
				&& !hosts.Contains(uri.Host))
			{
				hosts.Add(uri.Host);
				writer.Write(uri.Host + "\n");
			}
		}
	}
</script>
