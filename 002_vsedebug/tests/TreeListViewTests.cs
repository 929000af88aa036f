using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using SynapticEffect.Forms;
using Xunit;

namespace vsedebug.Tests
{
	public class TreeListViewTests
	{
		internal static TreeListView View(params TreeListNode[] nodes)
		{
			var view = new TreeListView { Size = new Size(500, 200) };
			view.Columns.AddRange(new[] { new ToggleColumnHeader { Text = "Name", Width = 200 }, new ToggleColumnHeader { Text = "Value", Width = 150 }, new ToggleColumnHeader { Text = "Type", Width = 150 } });
			foreach (TreeListNode node in nodes)
				view.Nodes.Add(node);
			return view;
		}

		internal static void Click(TreeListView view, int x, int row)
		{
			var args = new MouseEventArgs(MouseButtons.Left, 1, x, view.ItemHeight * (row + 1) + view.ItemHeight / 2, 0);
			typeof(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(view, new object[] { args });
		}

		[Fact]
		public void NodeCollectionGivesNullPastTheEndAndTracksParents()
		{
			var parent = new TreeListNode(true);
			var child = new TreeListNode();
			parent.Nodes.Add(child);
			Assert.Same(child, parent.Nodes[0]);
			Assert.Null(parent.Nodes[1]);
			Assert.Same(parent, child.ParentNode());
			parent.Nodes.Clear();
			Assert.Null(child.ParentNode());
		}

		[Fact]
		public void NodesUnderAClosedParentAreNotShown()
		{
			var top = new TreeListNode(true);
			var middle = new TreeListNode();
			var leaf = new TreeListNode();
			top.Nodes.Add(middle);
			middle.Nodes.Add(leaf);
			middle.IsExpanded = true;
			Assert.True(top.IsVisibleRendered);
			Assert.False(leaf.IsVisibleRendered);
			Assert.Equal(0, top.GetVisibleRenderedNodeCount(true));
			top.IsExpanded = true;
			Assert.True(leaf.IsVisibleRendered);
			Assert.Equal(1, top.GetVisibleRenderedNodeCount(false));
			Assert.Equal(2, top.GetVisibleRenderedNodeCount(true));
		}

		[Fact]
		public void ClickOnTheBoxOpensTheNodeAndClickOnTheRowSelectsIt()
		{
			var top = new TreeListNode(true) { Text = "s" };
			top.Nodes.Add(new TreeListNode("s.a", "int", "a"));
			var second = new TreeListNode(true) { Text = "i" };
			TreeListView view = View(top, second);
			bool openWhenRaised = false;
			view.Expand += (sender, e) => openWhenRaised = e.NodeChanged == top && top.IsExpanded;
			Click(view, 8, 0);
			Assert.True(openWhenRaised);
			Assert.Empty(view.SelectedNodes);
			Click(view, 100, 2);
			Assert.Same(second, Assert.Single(view.SelectedNodes));
			view.Nodes.Remove(second);
			Assert.Empty(view.SelectedNodes);
		}

		[Fact]
		public void AShownViewRedrawsWhenNodesBelowItChange()
		{
			var top = new TreeListNode(true) { Text = "s", IsExpanded = true };
			TreeListView view = View(top);
			using (var form = new Form())
			{
				form.Controls.Add(view);
				form.Show();
				Application.DoEvents();
				int redraws = 0;
				view.Invalidated += (sender, e) => redraws++;
				top.Nodes.Add(new TreeListNode("s.a", "int", "a"));
				Assert.Equal(1, redraws);
				view.Nodes.Clear();
				Assert.Equal(2, redraws);
			}
		}
	}
}
