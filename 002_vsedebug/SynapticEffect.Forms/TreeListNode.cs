using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using EnvDTE;

namespace SynapticEffect.Forms
{
	/// <summary>
	/// A row of a TreeListView: its name in Text, the other columns in SubItems, and the
	/// debugger expression it shows.
	/// </summary>
	public class TreeListNode
	{
		public enum TreeListNodeType
		{
			Normal,
			unsupported
		}

		private TreeListNodeCollection collection;
		private bool topLevel;

		public string Text = "";
		public List<string> SubItems = new List<string>();
		public TreeListNodeCollection Nodes;
		public object Tag;
		public bool IsExpanded;
		public bool UseItemStyleForSubItems;

		public Expression NodeExpression;
		public string ExpressionText;
		public string ExpressionType;
		public string CorrectName;
		public string PathToVariable;
		public string NameExpression;
		public string ValueExpression;
		public string NameTemplate;
		public TreeListNodeType NodeType;

		public TreeListNode()
		{
			Nodes = new TreeListNodeCollection(this);
		}

		public TreeListNode(bool toplevel) : this()
		{
			topLevel = toplevel;
		}

		public TreeListNode(string expressiontext, string expressiontype, string correctname) : this()
		{
			ExpressionText = expressiontext;
			ExpressionType = expressiontype;
			CorrectName = correctname;
			Text = correctname;
		}

		public TreeListNode(string expressiontext, string expressiontype, string nameexpression, string valueexpression, string nametemplate)
			: this(expressiontext, expressiontype, nameexpression)
		{
			NameExpression = nameexpression;
			ValueExpression = valueexpression;
			NameTemplate = nametemplate;
		}

		public Expressions DataMembers { get { return NodeExpression.DataMembers; } }
		public string Name { get { return NodeExpression.Name; } }
		public string Type { get { return NodeExpression.Type; } }
		public bool IsTopLevel { get { return topLevel; } }

		public TreeListNode ParentNode()
		{
			return collection == null ? null : collection.Owner;
		}

		/// <summary>The collection this node is in, null once it is taken out.</summary>
		internal void SetCollection(TreeListNodeCollection nodes)
		{
			collection = nodes;
		}

		/// <summary>Nodes below this one changed: tells the collections above, up to the view's.</summary>
		internal void OnNodesChanged()
		{
			if (collection != null)
				collection.OnChanged();
		}

		/// <summary>Shown: a top-level node, or one whose parent is open and shown.</summary>
		public bool IsVisibleRendered
		{
			get
			{
				TreeListNode parent = ParentNode();
				return parent == null ? topLevel : parent.IsExpanded && parent.IsVisibleRendered;
			}
		}

		/// <summary>How many nodes below this one are shown while it is, all levels when deep is true.</summary>
		public int GetVisibleRenderedNodeCount(bool deep)
		{
			if (!IsExpanded)
				return 0;
			int count = 0;
			foreach (TreeListNode child in Nodes)
				count += 1 + (deep ? child.GetVisibleRenderedNodeCount(true) : 0);
			return count;
		}
	}

	/// <summary>
	/// Child nodes; the indexer gives null past the end, a node added gets this owner as parent,
	/// and each change is told to the view that holds the nodes.
	/// </summary>
	public class TreeListNodeCollection : CollectionBase
	{
		private TreeListNode owner;

		/// <summary>Set by the view on its own Nodes: called after each change here or in any node below.</summary>
		internal MethodInvoker Changed;

		public TreeListNodeCollection(TreeListNode owner)
		{
			this.owner = owner;
		}

		internal TreeListNode Owner { get { return owner; } }

		public TreeListNode this[int index]
		{
			get { return index >= 0 && index < Count ? (TreeListNode)List[index] : null; }
		}

		public int Add(TreeListNode node)
		{
			return List.Add(node);
		}

		public void Remove(TreeListNode node)
		{
			List.Remove(node);
		}

		protected override void OnInsertComplete(int index, object value)
		{
			((TreeListNode)value).SetCollection(this);
			OnChanged();
		}

		protected override void OnRemoveComplete(int index, object value)
		{
			((TreeListNode)value).SetCollection(null);
			OnChanged();
		}

		protected override void OnClear()
		{
			foreach (TreeListNode node in List)
				node.SetCollection(null);
		}

		protected override void OnClearComplete()
		{
			OnChanged();
		}

		internal void OnChanged()
		{
			if (Changed != null)
				Changed();
			else if (owner != null)
				owner.OnNodesChanged();
		}
	}
}
