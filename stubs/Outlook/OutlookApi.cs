// Stand-in for Outlook automation (NetOffice.OutlookApi): not Outlook, only the members that 001's
// ExchangeViews calls, over a store kept in a folder of this machine: the OutlookStoreFolder
// setting of the program's .config, else OutlookStore under the user's local application data
// (Application.StoreFolder changes it while the program runs). A profile is the directory
// <store>/<profile>, its folders are directories below it, and a folder's views are files
// <view name>.view.xml in its directory holding the view's XML. Application.Running counts the
// applications started and not yet quit, as the Outlook processes left running.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;

namespace NetOffice.OutlookApi.Enums
{
	public enum OlViewType { olTableView = 0, olCardView = 1, olCalendarView = 2, olIconView = 3, olTimelineView = 4 }
}

namespace NetOffice.OutlookApi
{
	public class Application : IDisposable
	{
		public static string StoreFolder = ConfigurationManager.AppSettings["OutlookStoreFolder"]
			?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "OutlookStore");

		public _NameSpace GetNamespace(string type)
		{
			if (!string.Equals(type, "MAPI", StringComparison.OrdinalIgnoreCase))
				throw new ArgumentException("Only the MAPI namespace is available.");
			return new _NameSpace();
		}

		/// <summary>
		/// How many applications were started and have not quit: Outlook processes left running.
		/// </summary>
		public static int Running { get; private set; }

		private bool quit;

		public Application() { Running++; }

		public void Quit()
		{
			if (!quit)
				Running--;
			quit = true;
		}

		public void Dispose() { }
	}

	public class _NameSpace
	{
		private string profileFolder;

		/// <summary>
		/// Opens the profile; a profile that isn't in the store is refused.
		/// </summary>
		public void Logon(object profile, object password, object showDialog, object newSession)
		{
			string folder = Path.Combine(Application.StoreFolder, Convert.ToString(profile));
			if (!Directory.Exists(folder))
				throw new InvalidOperationException("The profile does not exist: " + profile);
			profileFolder = folder;
		}

		/// <summary>
		/// A top-level folder of the profile; a missing one throws.
		/// </summary>
		public MAPIFolder Folders(object name)
		{
			if (profileFolder == null)
				throw new InvalidOperationException("Log on first.");
			return MAPIFolder.Open(profileFolder, Convert.ToString(name));
		}
	}

	public class MAPIFolder
	{
		private readonly string path;

		private MAPIFolder(string path) { this.path = path; Views = new Views(path); }

		internal static MAPIFolder Open(string parent, string name)
		{
			string path = Path.Combine(parent, name);
			if (!Directory.Exists(path))
				throw new DirectoryNotFoundException("The folder does not exist: " + name);
			return new MAPIFolder(path);
		}

		/// <summary>
		/// A subfolder; a missing one throws.
		/// </summary>
		public MAPIFolder Folders(object name) { return Open(path, Convert.ToString(name)); }

		public Views Views { get; private set; }
	}

	public class Views : IEnumerable
	{
		private readonly string folder;
		internal Views(string folder) { this.folder = folder; }

		public View Add(string name, Enums.OlViewType viewType, object saveOption)
		{
			if (File.Exists(TableView.FileOf(folder, name)))
				throw new InvalidOperationException("A view of that name exists: " + name);
			return new TableView(folder, name, "<view type=\"table\"/>");
		}

		public IEnumerator GetEnumerator()
		{
			return Directory.GetFiles(folder, "*.view.xml").OrderBy(f => f)
				.Select(f => new TableView(folder, Path.GetFileName(f).Substring(0, Path.GetFileName(f).Length - ".view.xml".Length), File.ReadAllText(f))).GetEnumerator();
		}
	}

	public class View
	{
		private readonly string folder;

		internal View(string folder, string name, string xml) { this.folder = folder; Name = name; XML = xml; }

		public string Name { get; private set; }
		public string XML { get; set; }

		public void Save() { File.WriteAllText(TableView.FileOf(folder, Name), XML); }
	}

	public class TableView : View
	{
		internal TableView(string folder, string name, string xml) : base(folder, name, xml) { }

		internal static string FileOf(string folder, string name) { return Path.Combine(folder, name + ".view.xml"); }
	}
}
