using System;
using System.Collections;
using System.Collections.Generic;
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

		private TreeListNode parent;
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
			return parent;
		}

		internal void SetParent(TreeListNode node)
		{
			parent = node;
		}

		/// <summary>Shown: a top-level node, or one whose parent is open and shown.</summary>
		public bool IsVisibleRendered
		{
			get { return parent == null ? topLevel : parent.IsExpanded && parent.IsVisibleRendered; }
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

	/// <summary>Child nodes; the indexer gives null past the end, and a node added gets this owner as parent.</summary>
	public class TreeListNodeCollection : CollectionBase
	{
		private TreeListNode owner;

		public TreeListNodeCollection(TreeListNode owner)
		{
			this.owner = owner;
		}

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
			((TreeListNode)value).SetParent(owner);
		}

		protected override void OnRemoveComplete(int index, object value)
		{
			((TreeListNode)value).SetParent(null);
		}

		protected override void OnClear()
		{
			foreach (TreeListNode node in List)
				node.SetParent(null);
		}
	}
}
