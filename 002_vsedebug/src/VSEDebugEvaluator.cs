/*
 * Builds and refreshes the debugger's variable tree one node at a time. Evaluate is the entry
 * point: a type claimed by a loaded script is handed to that script. Otherwise
 * EvaluateUnsupportedType shows the expression's data members generically, and an expand of any
 * other node goes to Divide. Divide groups long runs of children into division nodes and
 * re-evaluates a division once its last element arrives, and CleanDivide trims divisions after the
 * count shrinks. SetupBasic fills a node from the debugger and is where recursion stops for hidden
 * or collapsed nodes.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using EnvDTE;

using SynapticEffect.Forms;

namespace vsedebug
{
	public class VSEDebugEvaluator
	{
		/// <summary>
		/// Must be assigned before the first Evaluate call, which reads it directly.
		/// </summary>
		public static VSEDebugScript DebugScripts;

		/// <summary>
		/// expand re-walks the children of an existing node; evaluate creates or refreshes a single
		/// node.
		/// </summary>
		public enum EvaluateAction
		{
			expand = 0,
			evaluate = 1
		}

		public static TreeListNode Evaluate(string currentexpression, string currenttype, string currentname, TreeListNode parentnode, TreeListNode currentnode, EvaluateAction action)
		{
			Script typescript = DebugScripts.GetTypeScript(currenttype);
			TreeListNode retnode;
			if (typescript == null)
			{
				// Without a script, an evaluate, or any action on a node already marked
				// unsupported, shows the value and its members. Expanding some other node, such as
				// a division, goes to Divide with element -1 and islastelement true, which only
				// re-evaluates its children if it is expanded.
				if (action == VSEDebugEvaluator.EvaluateAction.evaluate || (currentnode != null && currentnode.NodeType == TreeListNode.TreeListNodeType.unsupported))
				{
					retnode = EvaluateUnsupportedType(currentexpression, currenttype, currentname, parentnode, currentnode, action);
					if (retnode == null)
						return null;
				}
				else
				{
					retnode = Divide(currentexpression, currenttype, currentname, parentnode, currentnode, action, -1, true);
					if (retnode == null)
						return null;
				}
				
			}
			else
			{
				retnode = typescript.EvaluateType(currentexpression, currenttype, currentname, parentnode, currentnode, action, VSEUtil.VSDebugger);
				if (retnode == null)
					return null;
			}

			// Only new nodes are attached here; SetupBasic returns null after attaching under a
			// collapsed parent, so no node is added twice.
			if (parentnode != null && currentnode == null && retnode != null)
				parentnode.Nodes.Add(retnode);

			return retnode;
		}

		// We have a large number of elements coming in, so we need to divide them up
		// currentelement should be the actual element number of the element we are currently working with
		public static TreeListNode Divide(string currentexpression, string currenttype, string currentname, TreeListNode parentnode, TreeListNode currentnode, EvaluateAction action, int currentelement, bool islastelement)
		{
			if (parentnode == null)
				return null;

			int divisionnum = 0;
			TreeListNode currentdivision = null;

			if (action != EvaluateAction.expand)
			{
				// If ElementsPerDivision is 100 and RoundDown(250, 100) returns 200, element 250
				// goes to division index 2 at offset 50.
				divisionnum = VSEUtil.RoundDown(currentelement, VSEUtil.ElementsPerDivision) / VSEUtil.ElementsPerDivision;
				// Divisions are reused by position, so they must stay in element order under the
				// parent.
				if (parentnode.Nodes[divisionnum] != null)
					currentdivision = parentnode.Nodes[divisionnum];
				else
				{
					currentdivision = new TreeListNode();
					parentnode.Nodes.Add(currentdivision);
				}
			}
			else
				currentdivision = currentnode;

			if (action != EvaluateAction.expand)
			{
				int elementoffset = currentelement - VSEUtil.RoundDown(currentelement, VSEUtil.ElementsPerDivision);
				currentdivision.Text = "Elements " + VSEUtil.RoundDown(currentelement, VSEUtil.ElementsPerDivision) + " - " + ( VSEUtil.RoundUp(currentelement, VSEUtil.ElementsPerDivision) - 1 );
				// The division mirrors the parent's expression, value and type, and is marked
				// Normal, which is how CleanDivide recognises it.
				currentdivision.NodeExpression = parentnode.NodeExpression;
				currentdivision.NodeType = TreeListNode.TreeListNodeType.Normal;
				currentdivision.SubItems.Clear();
				currentdivision.SubItems.Add(parentnode.NodeExpression.Value);
				currentdivision.SubItems.Add(parentnode.NodeExpression.Type);

				// An existing slot is rewritten instead of adding a child; a new child is
				// appended, so it lands at elementoffset only if elements arrive in order.
				if (currentdivision.Nodes[elementoffset] == null)
				{
					TreeListNode newnode = new TreeListNode(currentexpression, currenttype, currentname);
					currentdivision.Nodes.Add(newnode);
				}
				else
				{
					TreeListNode tempnode = currentdivision.Nodes[elementoffset];
					tempnode.ExpressionText = currentexpression;
					tempnode.ExpressionType = currenttype;
					tempnode.CorrectName = currentname;
				}
			}

			if (currentdivision.IsExpanded)
			{
				// Children are re-evaluated once per division, when its last slot arrives or the
				// caller marks the last element: with 100 per division, element 99 gives 99 % 100
				// + 1 = 100. They get the division's parent as parentnode.
				if (islastelement || ( (currentelement % VSEUtil.ElementsPerDivision + 1) == VSEUtil.ElementsPerDivision ) )
				{
					foreach (TreeListNode nextnode in currentdivision.Nodes)
					{
						Evaluate(nextnode.ExpressionText, nextnode.ExpressionType, nextnode.CorrectName, parentnode, nextnode, EvaluateAction.evaluate);
					}
				}
			}

			return currentdivision;
		}

		// We have a large number of elements coming in, so we need to divide them up
		// currentelement should be the actual element number of the element we are currently working with
		public static TreeListNode Divide(string currentexpression, string currenttype, string currentnameexp, string currentvalueexp, string currentnametemplate, TreeListNode parentnode, TreeListNode currentnode, EvaluateAction action, int currentelement, bool islastelement)
		{
			if (parentnode == null)
				return null;

			int divisionnum = 0;
			TreeListNode currentdivision = null;

			if (action != EvaluateAction.expand)
			{
				divisionnum = VSEUtil.RoundDown(currentelement, VSEUtil.ElementsPerDivision) / VSEUtil.ElementsPerDivision;
				if (parentnode.Nodes[divisionnum] != null)
					currentdivision = parentnode.Nodes[divisionnum];
				else
				{
					currentdivision = new TreeListNode();
					parentnode.Nodes.Add(currentdivision);
				}
			}
			else
				currentdivision = currentnode;

			if (action != EvaluateAction.expand)
			{
				int elementoffset = currentelement - VSEUtil.RoundDown(currentelement, VSEUtil.ElementsPerDivision);

				currentdivision.Text = "Elements " + VSEUtil.RoundDown(currentelement, VSEUtil.ElementsPerDivision) + " - " + ( VSEUtil.RoundUp(currentelement, VSEUtil.ElementsPerDivision) - 1 );
				currentdivision.NodeExpression = parentnode.NodeExpression;
				currentdivision.NodeType = TreeListNode.TreeListNodeType.Normal;
				currentdivision.SubItems.Clear();
				currentdivision.SubItems.Add(parentnode.NodeExpression.Value);
				currentdivision.SubItems.Add(parentnode.NodeExpression.Type);

				if (currentdivision.Nodes[elementoffset] == null)
				{
					TreeListNode newnode = new TreeListNode(currentexpression, currenttype, currentnameexp, currentvalueexp, currentnametemplate);
					currentdivision.Nodes.Add(newnode);
				}
				else
				{
					TreeListNode tempnode = currentdivision.Nodes[elementoffset];
					tempnode.NameExpression = currentnameexp;
					tempnode.ValueExpression = currentvalueexp;
					tempnode.NameTemplate = currentnametemplate;
					tempnode.ExpressionText = currentexpression;
					tempnode.ExpressionType = currenttype;
					// CorrectName takes the name expression here, so that is what Evaluate later
					// receives as the node name.
					tempnode.CorrectName = currentnameexp;
				}
			}

			if (currentdivision.IsExpanded)
			{
				if (islastelement || ( (currentelement % VSEUtil.ElementsPerDivision + 1) == VSEUtil.ElementsPerDivision ) )
				{
					foreach (TreeListNode nextnode in currentdivision.Nodes)
					{
						Evaluate(nextnode.ExpressionText, nextnode.ExpressionType, nextnode.CorrectName, parentnode, nextnode, EvaluateAction.evaluate);
					}
				}
			}

			return currentdivision;
		}

		// totalitems is the total number of items displayed.
		public static void CleanDivide(TreeListNode parentnode, int totalitems)
		{
			int currentitemcnt = 0;
			int itemsleft;
			int numremove;

			// Iterates over a copy because divisions are removed from parentnode.Nodes inside the
			// loop; children that are not Normal are skipped and not counted.
			foreach (TreeListNode currentdivision in new ArrayList(parentnode.Nodes))
			{
				if (currentdivision.NodeType == TreeListNode.TreeListNodeType.Normal)
				{
					// With 100 per division and totalitems 250, the first two divisions keep all
					// 200, the third has 50 left and loses its last 50 children, and any later
					// division is removed.
					itemsleft = totalitems - currentitemcnt;
					// We need to do nothing here, because we are still displaying everything we need to.
					if (itemsleft >= currentdivision.Nodes.Count)
					{
						currentitemcnt += currentdivision.Nodes.Count;
					}
						// There are too many items here, and we don't need to display the division line.
						// So remove it.
					else if (itemsleft <= 0)
					{
						// A division that starts at or past the end is removed whole. Its count is still
						// added so that later divisions are also removed.
						currentitemcnt += currentdivision.Nodes.Count;
						parentnode.Nodes.Remove(currentdivision);
					}
						// There are too many items here, so remove the excess.
					else if (itemsleft < currentdivision.Nodes.Count)
					{
						// The full count is added even after trimming, so every following division
						// sees itemsleft at zero or below.
						currentitemcnt += currentdivision.Nodes.Count;
						numremove = currentdivision.Nodes.Count - itemsleft;
						for (int i=0; i<numremove; i++)
						{
							currentdivision.Nodes.RemoveAt(currentdivision.Nodes.Count-1);
						}
					}
				}
			}
		}

		public static TreeListNode EvaluateUnsupportedType(string currentexpression, string currenttype, string currentname, TreeListNode parentnode, TreeListNode currentnode, EvaluateAction action)
		{
			// SetupBasic returns null for hidden nodes, the __vfptr member and nodes under a
			// collapsed parent; nothing more is done for them.
			TreeListNode retnode = SetupBasic( currentexpression, currenttype, currentname, TreeListNode.TreeListNodeType.unsupported, parentnode, currentnode, action);
			if (retnode == null)
			{
				return null;
			}

			try
			{
				// A collapsed node with members is not recursed into; its members are evaluated
				// only once it is expanded.
				if (retnode.NodeExpression.DataMembers.Count > 0 && !retnode.IsExpanded)
				{
					// We need to insert a fake node so that the expansion icon is displayed.
					if (retnode.Nodes.Count == 0)
						retnode.Nodes.Add(new TreeListNode("NONE", "NONE", "DUMMY ITEM"));
					return retnode;
				}
			}
			catch {}
			
			TreeListNode newcurrentnode;
			Expression currentdatamember;
			try
			{
				// DataMembers runs from 1 while child nodes start at 0, so member i reuses child
				// i-1 when present; each member's expression is the node's path followed by its
				// name. An exception ends the loop, keeping members already done.
				for (int i=1; i<=retnode.NodeExpression.DataMembers.Count; i++)
				{
					currentdatamember = retnode.NodeExpression.DataMembers.Item( i );
					if (currentdatamember.IsValidValue)
					{
						if ( i-1 < retnode.Nodes.Count )
						{
							newcurrentnode = retnode.Nodes[i-1];
						}
						else
						{
							newcurrentnode = null;
						}

						Evaluate( retnode.PathToVariable + currentdatamember.Name, currentdatamember.Type, currentdatamember.Name, retnode, newcurrentnode, EvaluateAction.evaluate);
					}
				}
			}
			catch {}

			return retnode;
		}

		public static TreeListNode SetupBasic(string currentexpression, string currenttype, string currentname, TreeListNode.TreeListNodeType currentnodetype, TreeListNode parentnode, TreeListNode currentnode, EvaluateAction action)
		{
			// An existing node is skipped when it is not visibly rendered and
			// GetVisibleRenderedNodeCount(true) reports zero, so only what is on screen is
			// refreshed.
			if (currentnode != null && !(currentnode.IsVisibleRendered || currentnode.GetVisibleRenderedNodeCount(true) > 0))
			{
				return null;
			}

			if (currentname == "__vfptr")
				return null;

			TreeListNode retnode;
			if (currentnode == null)
				retnode = new TreeListNode(); 
			else
				retnode = currentnode;

			try
			{
				// A NullReferenceException leaves NodeExpression unchanged; any other failure
				// falls back to the first item of the parent's DataMembers.
				retnode.NodeExpression = VSEUtil.VSDebugger.GetExpression( currentexpression, true, -1 );
			}
			catch ( System.NullReferenceException )
			{
			}
			catch
			{
				retnode.NodeExpression = parentnode.DataMembers.Item( 1 );
			}
				
			retnode.ExpressionText = currentexpression;
			retnode.ExpressionType = currenttype;
			retnode.NodeType = currentnodetype;
			retnode.SubItems.Clear();
			// The value column comes from ValueExpression when Divide set one, otherwise from the
			// node's own expression; the type column always comes from NodeExpression.
			if (retnode.ValueExpression != null)
			{
				try
				{
					retnode.SubItems.Add(VSEUtil.VSDebugger.GetExpression(retnode.ValueExpression, true, -1).Value);
				}
				catch{}
			}
			else
			{
				retnode.SubItems.Add(retnode.NodeExpression.Value);
			}
			retnode.SubItems.Add(retnode.NodeExpression.Type);

			// Generate the complete path from root.  We need this for other functions.
			retnode.PathToVariable = VSEUtil.GenerateVariablePath( retnode );

			if (retnode.NameExpression != null)
			{
				try
				{
					// NAMEVAL in the template is replaced by the name expression's value, e.g.
					// "[NAMEVAL]" with value 7 gives "[7]"; on failure the previous text stays.
					retnode.Text = retnode.NameTemplate.Replace("NAMEVAL", VSEUtil.VSDebugger.GetExpression(retnode.NameExpression, true, -1).Value);
				}
				catch{}
			}
			else
			{
				retnode.Text = currentname;
			}
			retnode.UseItemStyleForSubItems = true;

			try
			{
				// When the name equals the type, the node uses the parent's data member of that
				// name and shares the parent's path instead of its own.
				if (currentname == currenttype)
				{
					foreach (Expression newexp in parentnode.NodeExpression.DataMembers)
					{
						if (newexp.Name == currenttype )
						{
							retnode.NodeExpression = newexp;
						}
					}
					retnode.PathToVariable = parentnode.PathToVariable;
				}

			}
			catch
			{
			}

			// Under a collapsed parent the node is attached if new, and null tells callers to stop
			// without recursing or attaching again.
			if (parentnode != null && !parentnode.IsExpanded)
			{
				if (currentnode == null)
					parentnode.Nodes.Add(retnode);
				return null;
			}

			return retnode;
		}
	}
}
