// Stand-in for Windows Task Scheduler (Microsoft.Win32.TaskScheduler): not the Windows service,
// only the members that the add-in's Schedule button calls. Registered tasks are files in a
// folder of this machine, one XML file a task: the folder is the TaskSchedulerFolder setting of
// the program's .config, else TaskScheduler under the user's local application data, and
// TaskService.Folder changes it while the program runs. TaskEditDialog shows the task's name,
// program, arguments and first run, and registers it on OK.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

namespace Microsoft.Win32.TaskScheduler
{
	public enum TaskLogonType { None = 0, Password = 1, S4U = 2, InteractiveToken = 3 }

	public class Task
	{
		internal Task(string name) { Name = name; }
		public string Name { get; private set; }
		public string Path { get { return "\\" + Name; } }
	}

	public class TaskFolder
	{
		public string Path { get { return "\\"; } }
	}

	public class TaskService : IDisposable
	{
		public static string Folder = ConfigurationManager.AppSettings["TaskSchedulerFolder"]
			?? System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler");

		/// <summary>
		/// The scheduler of this machine; a remote server or other credentials are not served.
		/// </summary>
		public TaskService(string targetServer, string userName, string accountDomain, string password, bool forceV1)
		{
			// Any non-empty targetServer throws here, and userName, accountDomain, password and
			// forceV1 are ignored, unlike the library, which connects to the named remote machine
			// with those credentials.
			if (!string.IsNullOrEmpty(targetServer))
				throw new NotSupportedException("Only this machine's scheduler is available.");
		}

		public TaskFolder RootFolder { get; } = new TaskFolder();

		public IEnumerable<Task> AllTasks
		{
			get
			{
				// Lists only the XML files directly in Folder, by file name, where the library's
				// AllTasks walks every folder of the scheduler.
				return Directory.Exists(Folder)
					? Directory.GetFiles(Folder, "*.xml").Select(f => new Task(System.IO.Path.GetFileNameWithoutExtension(f))).ToList()
					: new List<Task>();
			}
		}

		public TaskDefinition NewTask() { return new TaskDefinition(); }

		internal void Register(string name, TaskDefinition definition)
		{
			Directory.CreateDirectory(Folder);
			// Only ExecAction and DailyTrigger entries are written, so any other action or trigger
			// type in the definition is dropped, whereas the library registers all of them.
			new XElement("Task", new XAttribute("Name", name),
				new XElement("Description", definition.RegistrationInfo.Description),
				new XElement("LogonType", definition.Principal.LogonType),
				new XElement("Settings", new XAttribute("Enabled", definition.Settings.Enabled), new XAttribute("DisallowStartIfOnBatteries", definition.Settings.DisallowStartIfOnBatteries),
					new XAttribute("RunOnlyIfIdle", definition.Settings.RunOnlyIfIdle), new XAttribute("AllowDemandStart", definition.Settings.AllowDemandStart),
					new XAttribute("ExecutionTimeLimit", definition.Settings.ExecutionTimeLimit), new XAttribute("AllowHardTerminate", definition.Settings.AllowHardTerminate)),
				definition.Actions.OfType<ExecAction>().Select(a => new XElement("Exec", new XAttribute("Path", a.Path ?? ""), new XAttribute("Arguments", a.Arguments ?? ""), new XAttribute("WorkingDirectory", a.WorkingDirectory ?? ""))),
				definition.Triggers.OfType<DailyTrigger>().Select(t => new XElement("Daily", new XAttribute("DaysInterval", t.DaysInterval), new XAttribute("Enabled", t.Enabled),
					new XAttribute("StartBoundary", t.StartBoundary.ToString("s", CultureInfo.InvariantCulture)))))
				.Save(System.IO.Path.Combine(Folder, name + ".xml"));
		}

		public void Dispose() { }
	}

	public class TaskDefinition : IDisposable
	{
		public TaskPrincipal Principal { get; } = new TaskPrincipal();
		public TaskRegistrationInfo RegistrationInfo { get; } = new TaskRegistrationInfo();
		public TaskSettings Settings { get; } = new TaskSettings();
		public IList<Action> Actions { get; } = new List<Action>();
		public IList<Trigger> Triggers { get; } = new List<Trigger>();
		public void Dispose() { }
	}

	public class TaskPrincipal { public TaskLogonType LogonType { get; set; } }

	public class TaskRegistrationInfo { public string Description { get; set; } }

	public class TaskSettings
	{
		public bool Enabled { get; set; }
		public bool DisallowStartIfOnBatteries { get; set; }
		public bool RunOnlyIfIdle { get; set; }
		public bool AllowDemandStart { get; set; }
		public TimeSpan ExecutionTimeLimit { get; set; }
		public bool AllowHardTerminate { get; set; }
	}

	public abstract class Action : IDisposable
	{
		public void Dispose() { }
	}

	public class ExecAction : Action
	{
		public string Path { get; set; }
		public string Arguments { get; set; }
		public string WorkingDirectory { get; set; }
	}

	public abstract class Trigger : IDisposable
	{
		public bool Enabled { get; set; }
		public DateTime StartBoundary { get; set; }
		public void Dispose() { }
	}

	public class DailyTrigger : Trigger
	{
		public short DaysInterval { get; set; }
	}

	/// <summary>
	/// Shows a task for review; OK registers it under the name shown (when registerOnAccept).
	/// </summary>
	public class TaskEditDialog : Form
	{
		private readonly TaskService service;
		private readonly TaskDefinition definition;
		private readonly bool registerOnAccept;
		private readonly TextBox name;

		public TaskEditDialog(TaskService service, TaskDefinition definition, bool editable, bool registerOnAccept, string taskName, string folder)
		{
			this.service = service;
			this.definition = definition;
			this.registerOnAccept = registerOnAccept;
			Text = "Task: " + taskName;
			Width = 560;
			Height = 230;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			ExecAction exec = definition.Actions.OfType<ExecAction>().FirstOrDefault() ?? new ExecAction();
			Trigger trigger = definition.Triggers.FirstOrDefault();
			TableLayoutPanel grid = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2 };
			name = new TextBox { Text = taskName, ReadOnly = !editable, Width = 380 };
			AddRow(grid, "Name", name);
			AddRow(grid, "Program", new Label { Text = exec.Path, AutoSize = true });
			AddRow(grid, "Arguments", new Label { Text = exec.Arguments, AutoSize = true });
			AddRow(grid, "First run", new Label { Text = trigger == null ? "" : trigger.StartBoundary.ToString("g"), AutoSize = true });
			Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
			Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
			FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
			buttons.Controls.Add(cancel);
			buttons.Controls.Add(ok);
			Controls.Add(grid);
			Controls.Add(buttons);
			AcceptButton = ok;
			CancelButton = cancel;
		}

		private static void AddRow(TableLayoutPanel grid, string label, Control value)
		{
			grid.Controls.Add(new Label { Text = label, AutoSize = true });
			grid.Controls.Add(value);
		}

		protected override void OnFormClosing(FormClosingEventArgs e)
		{
			if (DialogResult == DialogResult.OK && registerOnAccept)
				service.Register(name.Text.Trim(), definition);
			base.OnFormClosing(e);
		}
	}
}
