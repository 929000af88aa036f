using System.Drawing;
using System.IO;
using EnvDTE;
using Ide;
using SynapticEffect.Forms;
using Xunit;
using static vsedebug.Tests.AddIn;

namespace vsedebug.Tests
{
	public class RulesTests
	{
		static TreeListNode Node(string name, string type, string value = "")
		{
			var variable = new Variable { Name = name, Type = type, Value = value };
			return new TreeListNode(true) { ExpressionText = name, NodeExpression = Forward.Of<Expression>(new SessionExpression(name, variable)) };
		}

		[Fact]
		public void SettingsFileRoundTrips()
		{
			string file = Path.GetTempFileName();
			VSEUtil.ElementsPerDivision = 7;
			VSEUtil.delaymode = VSEUtil.DelayMode.delay;
			VSEUtil.UpdateDelay = 99;
			VSEUtil.AutosLinesBefore = 2;
			VSEUtil.AutosLinesAfter = 3;
			VSEUtil.DisplayFont = new Font("DejaVu Sans", 12, FontStyle.Bold);
			VSEUtil.WriteSettingsFile(file);
			VSEUtil.ElementsPerDivision = VSEUtil.UpdateDelay = VSEUtil.AutosLinesBefore = VSEUtil.AutosLinesAfter = 0;
			VSEUtil.delaymode = VSEUtil.DelayMode.none;
			VSEUtil.DisplayFont = null;
			VSEUtil.ReadSettingsFile(file);
			File.Delete(file);
			Assert.Equal(new[] { 7, 99, 2, 3 }, new[] { VSEUtil.ElementsPerDivision, VSEUtil.UpdateDelay, VSEUtil.AutosLinesBefore, VSEUtil.AutosLinesAfter });
			Assert.Equal(VSEUtil.DelayMode.delay, VSEUtil.delaymode);
			Assert.Equal(new Font("DejaVu Sans", 12, FontStyle.Bold), VSEUtil.DisplayFont);
		}

		[Fact]
		public void RoundingAlwaysAddsAMultipleUpAndTruncatesDown()
		{
			Assert.Equal(20, VSEUtil.RoundUp(15, 10));
			Assert.Equal(30, VSEUtil.RoundUp(20, 10));
			Assert.Equal(10, VSEUtil.RoundDown(15, 10));
			Assert.Equal(-10, VSEUtil.RoundDown(-15, 10));
		}

		[Fact]
		public void VariablePathSeparatorFollowsTheType()
		{
			Assert.Equal("a", VSEUtil.GenerateVariablePath(Node("a", "int [12]")));
			Assert.Equal("p->", VSEUtil.GenerateVariablePath(Node("p", "Foo *")));
			Assert.Equal("this->", VSEUtil.GenerateVariablePath(Node("this", "Foo")));
			Assert.Equal("s.", VSEUtil.GenerateVariablePath(Node("s", "S")));
		}

		[Fact]
		public void ExpressionsCompareTheirMembersAtTheNextLevel()
		{
			var first = new Variable { Name = "s", Type = "S", Value = "{...}", Members = { new Variable { Name = "a", Type = "int", Value = "1" } } };
			var second = new Variable { Name = "s", Type = "S", Value = "{...}", Members = { new Variable { Name = "a", Type = "int", Value = "2" } } };
			Expression one = Forward.Of<Expression>(new SessionExpression("s", first)), two = Forward.Of<Expression>(new SessionExpression("s", second));
			Assert.True(VSEUtil.ExpressionsAreEqual(one, two, 1));
			Assert.False(VSEUtil.ExpressionsAreEqual(one, two, 2));
		}

		[Fact]
		public void DivideLabelsEachBlockAndCleanDivideTrimsToTheCount()
		{
			VSEUtil.ElementsPerDivision = 10;
			TreeListNode parent = Node("v", "std::vector<int>", "[25]");
			for (int i = 0; i < 25; i++)
				VSEDebugEvaluator.Divide("v[" + i + "]", "int", "[" + i + "]", parent, null, VSEDebugEvaluator.EvaluateAction.evaluate, i, i == 24);
			Assert.Equal(new[] { "Elements 0 - 9", "Elements 10 - 19", "Elements 20 - 29" }, Texts(parent.Nodes));
			Assert.Equal(new[] { "[25]", "std::vector<int>" }, parent.Nodes[0].SubItems);
			Assert.Equal(5, parent.Nodes[2].Nodes.Count);
			VSEDebugEvaluator.CleanDivide(parent, 12);
			Assert.Equal(new[] { "Elements 0 - 9", "Elements 10 - 19" }, Texts(parent.Nodes));
			Assert.Equal(new[] { "[10]", "[11]" }, Texts(parent.Nodes[1].Nodes));
		}
	}
}
