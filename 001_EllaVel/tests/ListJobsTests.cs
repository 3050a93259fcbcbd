namespace EllaVel.Tests
{
	using System;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.Drawing;
	using System.Linq;
	using System.Reflection;
	using System.Windows.Forms;
	using Xunit;

	/// <summary>
	/// The jobs of ctlUserControlList as a host form uses it. Each test creates and drives its form on its own
	/// thread and pumps messages (Application.DoEvents) until a condition holds or a bounded wait ends.
	/// </summary>
	public class ListJobsTests
	{
		private List<string> m_lsEvents = new List<string>();

		/// <summary>
		/// A shown form (list area 200 x 200) holding the list, filled before it is shown, as hosts do;
		/// items are 50 x 20 panels holding a button, named by their number.
		/// </summary>
		private ctlUserControlList NewList(Form frm, int iCount, bool bAdaptWidth = true, ctlUserControlList.eOrientation eOrientation = ctlUserControlList.eOrientation.Vertical)
		{
			frm.ClientSize = new Size(217, 217);
			ctlUserControlList lst = new ctlUserControlList { Dock = DockStyle.Fill, AdaptControlWidth = bAdaptWidth, Orientation = eOrientation };
			lst.OnControlSelected += delegate (Control c) { m_lsEvents.Add("sel " + (c == null ? "null" : c.Name)); };
			lst.OnControlDeselected += delegate (Control c) { m_lsEvents.Add("desel " + (c == null ? "null" : c.Name)); };
			frm.Controls.Add(lst);
			lst.BeginUpdate();
			for (int i = 0; i < iCount; i++)
			{
				Panel pnl = new Panel { Name = i.ToString(), Size = new Size(50, 20), Tag = i };
				pnl.Controls.Add(new Button { Text = i.ToString(), Dock = DockStyle.Fill });
				lst.Add(pnl);
			}
			lst.EndUpdate();
			frm.Show();
			WaitFor(() => lst.Items[0].Parent != null);
			return lst;
		}

		private static bool WaitFor(Func<bool> bCondition, int iMs = 3000)
		{
			Stopwatch oWatch = Stopwatch.StartNew();
			while (!bCondition() && oWatch.ElapsedMilliseconds < iMs)
			{
				Application.DoEvents();
				System.Threading.Thread.Sleep(10);
			}
			return bCondition();
		}

		/// <summary>Wholly inside the list's visible area.</summary>
		private static bool InView(Control c)
		{
			return c.Parent != null && c.Left >= 0 && c.Top >= 0 && c.Right <= c.Parent.Width && c.Bottom <= c.Parent.Height;
		}

		/// <summary>The item the list shows at its top left corner.</summary>
		private static int TopItem(ctlUserControlList lst)
		{
			return lst.Items.FindIndex(c => c.Parent != null && c.Location == Point.Empty);
		}

		private static T Bar<T>(ctlUserControlList lst) where T : ScrollBar
		{
			return lst.Controls.OfType<T>().Single();
		}

		/// <summary>The user drags the bar's thumb to iValue.</summary>
		private static void DragBar(ScrollBar bar, int iValue)
		{
			typeof(ScrollBar).GetMethod("OnScroll", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(bar, new object[] { new ScrollEventArgs(ScrollEventType.ThumbPosition, iValue) });
			bar.Value = iValue;
		}

		[Fact]
		public void ShowsItemsInOneAndInSeveralColumns()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 20);
				Assert.Equal(new Point(0, 20), lst.Items[1].Location);
				Assert.Equal(200, lst.Items[0].Width);
				Assert.True(InView(lst.Items[9]));
			}
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 20, false);
				Assert.Equal(new Point(50, 0), lst.Items[1].Location);
				Assert.Equal(new Point(0, 20), lst.Items[4].Location);
				Assert.True(InView(lst.Items[19]));
			}
		}

		[Fact]
		public void SelectsByClickAndBySelectControlWithEvents()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 20);
				m_lsEvents.Clear();
				((Button)lst.Items[2].Controls[0]).PerformClick();
				Assert.True(WaitFor(() => lst.CurrentSelected == lst.Items[2]));
				lst.SelectControl(lst.Items[5]);
				Assert.Same(lst.Items[5], lst.CurrentSelected);
				Assert.Equal(new[] { "desel null", "sel 2", "desel 2", "sel 5" }, m_lsEvents);
				// A list area lower than an item: the clicked item that shows stays on the panel.
				frm.ClientSize = new Size(217, 15);
				Control ctlShown = lst.Items[TopItem(lst)];
				((Button)ctlShown.Controls[0]).PerformClick();
				Assert.True(WaitFor(() => lst.CurrentSelected == ctlShown));
				Assert.Equal(lst.Items.IndexOf(ctlShown), TopItem(lst));
			}
		}

		private class cDescending : IComparer<Control>
		{
			public int Compare(Control a, Control b)
			{
				return ((int)b.Tag).CompareTo((int)a.Tag);
			}
		}

		[Fact]
		public void SortsWithComparer()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 20);
				lst.Comparer = new cDescending();
				Assert.Equal(Point.Empty, lst.Items.First(c => c.Name == "19").Location);
				Assert.Equal(new Point(0, 20), lst.Items.First(c => c.Name == "18").Location);
				lst.Add(new Panel { Name = "7b", Size = new Size(50, 20), Tag = 7 });
				Assert.Equal(lst.Items.Select(c => (int)c.Tag).OrderByDescending(i => i), lst.Items.Select(c => (int)c.Tag));
			}
		}

		[Fact]
		public void ScrollsToFirstAndLastItem()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 41, false);
				VScrollBar bar = Bar<VScrollBar>(lst);
				lst.SelectControl(lst.Items[40]);
				Assert.True(InView(lst.Items[40]));
				Assert.Equal(TopItem(lst), bar.Value * 4);
				lst.SelectControl(lst.Items[0]);
				Assert.Equal(0, TopItem(lst));
				Assert.Equal(0, bar.Value);
				DragBar(bar, bar.Maximum);
				Assert.True(InView(lst.Items[40]));
				// A list area of one row: each step of the bar is a row, and its last step shows the last row.
				frm.ClientSize = new Size(217, 20);
				DragBar(bar, 1);
				Assert.Equal(4, TopItem(lst));
				DragBar(bar, bar.Maximum);
				Assert.True(InView(lst.Items[40]));
			}
		}

		/// <summary>
		/// Scrolled in one column (one row), then shown in four columns (ten rows): the top item starts a row and the
		/// bar shows that row, so the first items can be scrolled to.
		/// </summary>
		[Fact]
		public void TopStartsRowAfterColumnsChange()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 40);
				VScrollBar bar = Bar<VScrollBar>(lst);
				DragBar(bar, 3);
				lst.AdaptControlWidth = false;
				foreach (Control c in lst.Items)
					c.Width = 50;
				lst.Rebuild();
				Assert.Equal(0, TopItem(lst));
				Assert.Equal(0, bar.Value);
			}
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 60, true, ctlUserControlList.eOrientation.Horizontal);
				HScrollBar bar = Bar<HScrollBar>(lst);
				lst.AdaptControlHeight = true;
				lst.Rebuild();
				DragBar(bar, 13);
				lst.AdaptControlHeight = false;
				foreach (Control c in lst.Items)
					c.Height = 20;
				lst.Rebuild();
				Assert.Equal(10, TopItem(lst));
				Assert.Equal(1, bar.Value);
			}
		}

		[Fact]
		public void RemovesAndClears()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 30);
				Control ctlLast = lst.Items[29];
				lst.SelectControl(ctlLast);
				m_lsEvents.Clear();
				lst.Remove(ctlLast);
				Assert.Null(lst.CurrentSelected);
				Assert.Equal(new[] { "desel 29" }, m_lsEvents);
				DragBar(Bar<VScrollBar>(lst), 28);
				for (int i = 28; i >= 10; i--)
					lst.RemoveAt(i);
				Assert.True(InView(lst.Items[9]));
				lst.Clear();
				Assert.Empty(lst.Items);
				Assert.Empty(lst.Controls.OfType<Panel>().Single().Controls.Cast<Control>());
				lst.BeginUpdate();
				lst.Add(new Panel { Name = "new", Size = new Size(50, 20) });
				lst.EndUpdate();
				Assert.Equal(0, TopItem(lst));
			}
		}

		[Fact]
		public void LaysOutAndScrollsHorizontally()
		{
			using (Form frm = new Form())
			{
				ctlUserControlList lst = NewList(frm, 60, true, ctlUserControlList.eOrientation.Horizontal);
				HScrollBar bar = Bar<HScrollBar>(lst);
				Assert.Equal(new Point(0, 20), lst.Items[1].Location);
				Assert.Equal(new Point(50, 0), lst.Items[10].Location);
				lst.SelectControl(lst.Items[59]);
				Assert.True(InView(lst.Items[59]));
				Assert.Equal(TopItem(lst), bar.Value * 10);
			}
		}
	}
}
