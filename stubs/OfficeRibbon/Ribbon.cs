// Stand-in for the Office ribbon runtime (Microsoft.Office.Tools.Ribbon and
// Microsoft.Office.Core.RibbonControlSize): not Office, only the members that the add-in's
// designer files and DecisionRibbon call, plus what a host needs to drive a ribbon: the host
// raises a ribbon's Load with RaiseLoad and a button's Click with PerformClick, passing the Excel
// window as the control's Context.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

namespace Microsoft.Office.Core
{
	public enum RibbonControlSize
	{
		RibbonControlSizeRegular = 0,
		RibbonControlSizeLarge = 1
	}
}

namespace Microsoft.Office.Tools
{
	/// <summary>
	/// The host's factory for the add-in's objects.
	/// </summary>
	public class Factory
	{
		private readonly Ribbon.RibbonFactory ribbonFactory;

		public Factory(Ribbon.RibbonFactory ribbonFactory) { this.ribbonFactory = ribbonFactory; }

		public Ribbon.RibbonFactory GetRibbonFactory() { return ribbonFactory; }
	}
}

namespace Microsoft.Office.Tools.Ribbon
{
	public class RibbonFactory
	{
		public RibbonTab CreateRibbonTab() { return new RibbonTab(); }
		public RibbonGroup CreateRibbonGroup() { return new RibbonGroup(); }
		public RibbonButton CreateRibbonButton() { return new RibbonButton(); }
		public RibbonSeparator CreateRibbonSeparator() { return new RibbonSeparator(); }
	}

	public abstract class RibbonComponent
	{
		public string Name { get; set; }
		public void SuspendLayout() { }
		public void ResumeLayout(bool performLayout) { }
		public void PerformLayout() { }
	}

	public class RibbonTab : RibbonComponent
	{
		public string Label { get; set; }
		public IList<RibbonGroup> Groups { get; } = new List<RibbonGroup>();
	}

	public class RibbonGroup : RibbonComponent
	{
		public string Label { get; set; }
		public IList<RibbonControl> Items { get; } = new List<RibbonControl>();
	}

	public abstract class RibbonControl : RibbonComponent
	{
		/// <summary>
		/// The window the control is used in: for Excel, the Excel window.
		/// </summary>
		public object Context { get; set; }
	}

	public class RibbonSeparator : RibbonControl { }

	public delegate void RibbonControlEventHandler(object sender, RibbonControlEventArgs e);

	public class RibbonControlEventArgs : EventArgs
	{
		public RibbonControlEventArgs(RibbonControl control) { Control = control; }
		public RibbonControl Control { get; private set; }
	}

	public class RibbonButton : RibbonControl
	{
		public Core.RibbonControlSize ControlSize { get; set; }
		public Image Image { get; set; }
		public string Label { get; set; }
		public string ScreenTip { get; set; }
		public bool ShowImage { get; set; }
		public string SuperTip { get; set; }
		public event RibbonControlEventHandler Click;

		/// <summary>
		/// The host's click: raises Click with the control's Context set to the given window.
		/// </summary>
		public void PerformClick(object context)
		{
			Context = context;
			Click?.Invoke(this, new RibbonControlEventArgs(this));
		}
	}

	public class RibbonUIEventArgs : EventArgs { }

	public delegate void RibbonUIEventHandler(object sender, RibbonUIEventArgs e);

	public class RibbonBase : Component
	{
		public RibbonBase(RibbonFactory factory) { Factory = factory; }

		public RibbonFactory Factory { get; private set; }
		public string Name { get; set; }
		public string RibbonType { get; set; }
		public IList<RibbonTab> Tabs { get; } = new List<RibbonTab>();
		public event RibbonUIEventHandler Load;

		public void SuspendLayout() { }
		public void ResumeLayout(bool performLayout) { }
		public void PerformLayout() { }

		/// <summary>
		/// The host's load of the ribbon.
		/// </summary>
		public void RaiseLoad()
		{
			Load?.Invoke(this, new RibbonUIEventArgs());
		}
	}

	/// <summary>
	/// The add-in's ribbons; each is made on its first request and kept.
	/// </summary>
	public class RibbonCollectionBase
	{
		private readonly Dictionary<Type, RibbonBase> ribbons = new Dictionary<Type, RibbonBase>();

		protected RibbonCollectionBase(RibbonFactory factory) { Factory = factory; }

		public RibbonFactory Factory { get; private set; }

		public T GetRibbon<T>() where T : RibbonBase, new()
		{
			RibbonBase ribbon;
			if (!ribbons.TryGetValue(typeof(T), out ribbon))
				ribbons[typeof(T)] = ribbon = new T();
			return (T)ribbon;
		}
	}
}
