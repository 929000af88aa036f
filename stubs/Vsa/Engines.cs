// Stand-ins for the VSA engines that the Scripting library creates. The VB engine compiles
// Visual Basic. No JScript.NET compiler is served anywhere, so the JScript engine is a plain
// stand-in that compiles C#, reading a leading "import X" line as "using X;".
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.VisualBasic;

namespace Microsoft.VisualBasic.Vsa
{
    public class VsaEngine : Microsoft.Vsa.RoslynEngine
    {
        // Each event source is a WithEvents field of the code item's module, declared on the line
        // of its last End Module so that line numbers stay as written.
        protected override SyntaxTree Parse(string source, string path, IEnumerable<KeyValuePair<string, string>> eventSources)
        {
            int end = source.LastIndexOf("End Module", System.StringComparison.OrdinalIgnoreCase);
            if (end != -1)
                source = source.Insert(end, string.Concat(eventSources.Select(e => "Public WithEvents " + e.Key + " As " + e.Value + " : ")));
            return VisualBasicSyntaxTree.ParseText(source, path: path, encoding: System.Text.Encoding.UTF8);
        }

        protected override Compilation CreateCompilation(string assemblyName, IEnumerable<SyntaxTree> trees, IEnumerable<MetadataReference> references)
        {
            return VisualBasicCompilation.Create(assemblyName, trees, references,
                new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, rootNamespace: RootNamespace ?? ""));
        }

        protected override IEnumerable<string> DefaultReferences()
        {
            return base.DefaultReferences().Concat(new[] { "Microsoft.VisualBasic.dll" });
        }
    }
}

namespace Microsoft.JScript.Vsa
{
    public class VsaEngine : Microsoft.Vsa.RoslynEngine
    {
        static readonly Regex Import = new Regex(@"\A(\s*)import\s+([\w.]+)\s*;?[ \t]*$", RegexOptions.Multiline);

        protected override SyntaxTree Parse(string source, string path, IEnumerable<KeyValuePair<string, string>> eventSources)
        {
            string rest = source, usings = "";
            Match m;
            while ((m = Import.Match(rest)).Success)
            {
                usings += m.Groups[1].Value + "using " + m.Groups[2].Value + ";";
                rest = rest.Substring(m.Length);
            }
            return CSharpSyntaxTree.ParseText(usings + rest, path: path, encoding: System.Text.Encoding.UTF8);
        }

        protected override Compilation CreateCompilation(string assemblyName, IEnumerable<SyntaxTree> trees, IEnumerable<MetadataReference> references)
        {
            return CSharpCompilation.Create(assemblyName, trees, references, new CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary));
        }
    }
}
