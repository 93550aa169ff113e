/*
 * Crawls outward from a starting site and draws each site as a diagram node, with links from each
 * site to the sites it points to. A timer posts work to the UI thread, where TimerCheck queues the
 * address in the text box and Index requests the next queued site's links through a server page.
 * When the download completes, Parse adds nodes and links for new sites, queues them, reruns a
 * spring layout, and clears referer so the next request can start.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Threading;
using System.Windows.Browser;
using MindFusion.Diagramming;
using MindFusion.Diagramming.Layout;

namespace WebCrawler
{
	public partial class Page : UserControl
	{
		/// <summary>
		/// Queue of sites awaiting a request; Index always takes from the front, and an entry may
		/// be queued more than once.
		/// </summary>
		List<string> domainsToVisit = new List<string>();
		/// <summary>
		/// Node of the site whose request is in flight; while non-null, Index starts nothing new
		/// until Parse resets it.
		/// </summary>
		ShapeNode referer;
		/// <summary>
		/// A key here means the site already has a node, so Parse will not queue or link it again.
		/// </summary>
		Dictionary<string, ShapeNode> domainToItem = new Dictionary<string, ShapeNode>();
		Timer timer;
		bool stopped = true;

		public Page()
		{
			InitializeComponent();

			diagram.DefaultShape = Shapes.Rectangle;
			this.Loaded += (s, e) => Setup();
		}

		void Setup()
		{
			// Fires every 2000 ms on a thread-pool thread, which is why TimerCheck must move to
			// the UI thread.
			timer = new Timer(TimerCheck, null, 0, 2000);
			url.Text = "www.silverlight.net";
			go.Click +=
				(s, e) =>
				{
					// The timer keeps running; while stopped, TimerCheck just returns.
					stopped = !stopped;
					go.Content = stopped ? "go" : "stop";
				};
		}

		void TimerCheck(object obj)
		{
			System.Diagnostics.Debug.WriteLine("get timer");
			if (stopped)
				return;

			// Off the UI thread, the same call is re-posted through the dispatcher, where
			// CheckAccess then succeeds.
			if (url.Dispatcher.CheckAccess())
			{
				if (!domainToItem.ContainsKey(url.Text))
					domainsToVisit.Add(url.Text);
				Index();
			}
			else
				url.Dispatcher.BeginInvoke(() => TimerCheck(obj));
		}

		void Index()
		{
			if (referer != null)
				return;

			if (domainsToVisit.Count == 0)
				return;

			string site = domainsToVisit[0];
			domainsToVisit.RemoveAt(0);

			string addr = site.StartsWith("http://") ? site :
				"http://" + site;

			referer = EnsureSite(site);
			referer.Brush = Brushes.Red;
			var webClient = new WebClient();
			webClient.DownloadStringCompleted +=
				(s, e) => Parse(e.Error == null ? e.Result : "");
			string param = HttpUtility.UrlEncode(addr);
			// Resolved against the hosting page's address; Parse expects the reply as one link per
			// line.
			Uri uri = new Uri(HtmlPage.Document.DocumentUri,
				"GetLinks.aspx?url=" + param);
			webClient.DownloadStringAsync(uri);

			status.Text = "Requesting " + site + "...";
		}

		void Parse(string links)
		{
			var time = DateTime.Now;

			foreach (string site in links.Split('\n'))
			{
				if (site.Length == 0)
					continue;

				if (domainToItem.ContainsKey(site))
					continue;

				domainsToVisit.Add(site);
				ShapeNode node = EnsureSite(site);
				diagram.Factory.CreateDiagramLink(referer, node);
				status.Text = "Running layout";

				// The layout is rerun after every new link, not once per page.
				SpringLayout layout = new SpringLayout();
				layout.EnableClusters = true;
				layout.IterationCount = 300;
				layout.Arrange(diagram);

				status.Text = "Idle";
			}

			diagram.ResizeToFitItems(10);
			// Drops the red highlight set in Index.
			referer.ClearValue(DiagramItem.BrushProperty);
			referer = null;

			var diff = DateTime.Now - time;
			System.Diagnostics.Debug.WriteLine(diff);
		}

		ShapeNode EnsureSite(string site)
		{
			ShapeNode node = null;
			if (!domainToItem.TryGetValue(site, out node))
			{
				domainToItem[site] = node =
					diagram.Factory.CreateShapeNode(10, 10, 40, 40);
				node.Text = site;
				node.ResizeToFitText();
			}

			return node;
		}
	}
}
