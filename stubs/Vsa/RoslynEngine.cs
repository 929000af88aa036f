// Stand-in for the VSA script engines: a working engine that compiles its code items with Roslyn
// in memory, loads the result and hands each event source its host object from the site.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Reflection.Metadata;
using System.Reflection.PortableExecutable;
using System.Runtime.InteropServices;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Emit;

namespace Microsoft.Vsa
{
    public abstract class RoslynEngine : IVsaEngine, IVsaItems
    {
        readonly List<IVsaItem> items = new List<IVsaItem>();
        readonly List<string> referencePaths = new List<string>();
        byte[] pe, pdb;
        Assembly assembly;

        public IVsaSite Site { get; set; }
        public string RootMoniker { get; set; }
        public string RootNamespace { get; set; }
        public string Name { get; set; }
        public IVsaItems Items { get { return this; } }
        public bool IsRunning { get { return assembly != null; } }
        public Assembly Assembly { get { return assembly; } }

        // Every engine's references, for the one handler that resolves what a loaded script needs.
        static readonly List<string> knownPaths = new List<string>();

        static RoslynEngine()
        {
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssembly;
        }

        /// <summary>
        /// InitNew does nothing and checks nothing in this stub, whereas the VSA engines throw a
        /// VsaException from it when the root moniker or the site has not been set.
        /// </summary>
        public void InitNew() { }

        public IVsaItem CreateItem(string name, VsaItemType itemType, VsaItemFlag itemFlag)
        {
            if (items.Any(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase)))
                throw new VsaException("An item named " + name + " already exists");
            // In this stub an AppGlobal item becomes a plain code item, whereas VSA engines create
            // a global item for that type.
            IVsaItem item = itemType == VsaItemType.Reference ? (IVsaItem)new ReferenceItem(name) : new CodeItem(name);
            items.Add(item);
            return item;
        }

        /// <summary>The source that is compiled for a code item: its text with the event sources declared.</summary>
        protected abstract SyntaxTree Parse(string source, string path, IEnumerable<KeyValuePair<string, string>> eventSources);
        protected abstract Compilation CreateCompilation(string assemblyName, IEnumerable<SyntaxTree> trees, IEnumerable<MetadataReference> references);
        protected virtual IEnumerable<string> DefaultReferences() { yield return typeof(object).Assembly.Location; }

        public bool Compile()
        {
            referencePaths.Clear();
            var wanted = DefaultReferences().Concat(items.OfType<ReferenceItem>().Select(r => r.AssemblyName)).ToList();
            var given = wanted.Where(w => w.IndexOfAny(new[] { '/', '\\' }) != -1).Select(Path.GetDirectoryName).ToList();
            foreach (string name in wanted)
                AddReferenceWithDependencies(Locate(name, given));
            var trees = items.OfType<CodeItem>().Select(c => Parse(c.SourceText ?? "", c.Name, c.EventSources)).ToList();
            var compilation = CreateCompilation(Name ?? RootNamespace ?? "script", trees,
                referencePaths.Select(p => (MetadataReference)MetadataReference.CreateFromFile(p)));
            var peStream = new MemoryStream();
            var pdbStream = new MemoryStream();
            EmitResult result = compilation.Emit(peStream, pdbStream, options: new EmitOptions(debugInformationFormat: DebugInformationFormat.PortablePdb));
            // In this stub every error is reported and the result of OnCompilerError is ignored,
            // whereas in VSA a false result from the site stops the reporting of further errors.
            foreach (Diagnostic d in result.Diagnostics.Where(d => d.Severity == DiagnosticSeverity.Error))
                Site.OnCompilerError(new VsaError(d));
            if (!result.Success)
                return false;
            pe = peStream.ToArray();
            pdb = pdbStream.ToArray();
            return true;
        }

        public void Run()
        {
            // In this stub Run throws when nothing has been compiled, whereas VSA engines ask the
            // site's GetCompiledState for saved state and run that.
            if (pe == null)
                throw new VsaException("The engine has no compiled state");
            assembly = Assembly.Load(pe, pdb);
            foreach (CodeItem item in items.OfType<CodeItem>())
                foreach (var source in item.EventSources)
                    SetEventSource(source.Key, Site.GetEventSourceInstance(item.Name, source.Key));
        }

        void SetEventSource(string name, object instance)
        {
            const BindingFlags flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.IgnoreCase;
            foreach (Type type in assembly.GetTypes())
            {
                PropertyInfo property = type.GetProperty(name, flags);
                FieldInfo field = type.GetField(name, flags);
                if (property != null && property.CanWrite)
                    property.SetValue(null, instance, null);
                else if (field != null)
                    field.SetValue(null, instance);
            }
        }

        public void Reset()
        {
            assembly = null;
        }

        public void SaveCompiledState(out byte[] pe, out byte[] debugInfo)
        {
            if (this.pe == null)
                throw new VsaException("The engine has no compiled state");
            pe = this.pe;
            debugInfo = pdb;
        }

        // A bare file name is taken from the runtime's folder, its facades, the folders of the other
        // references or the assemblies already loaded; anything else is a path.
        static string Locate(string name, IEnumerable<string> folders)
        {
            if (name.IndexOfAny(new[] { '/', '\\' }) != -1)
                return name;
            string runtime = RuntimeEnvironment.GetRuntimeDirectory();
            foreach (string folder in new[] { runtime, Path.Combine(runtime, "Facades") }.Concat(folders))
                if (File.Exists(Path.Combine(folder, name)))
                    return Path.Combine(folder, name);
            foreach (Assembly loaded in AppDomain.CurrentDomain.GetAssemblies())
                if (!loaded.IsDynamic && loaded.Location != "" && string.Equals(Path.GetFileName(loaded.Location), name, StringComparison.OrdinalIgnoreCase))
                    return loaded.Location;
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name);
        }

        // The assemblies a reference needs come along when they lie beside it or in the runtime's folder.
        void AddReferenceWithDependencies(string path)
        {
            path = Path.GetFullPath(path);
            if (referencePaths.Any(p => string.Equals(Path.GetFileName(p), Path.GetFileName(path), StringComparison.OrdinalIgnoreCase)))
                return;
            referencePaths.Add(path);
            lock (knownPaths)
                if (!knownPaths.Contains(path))
                    knownPaths.Add(path);
            if (!File.Exists(path))
                return;
            var dependencies = new List<string>();
            using (var reader = new PEReader(File.OpenRead(path)))
            {
                MetadataReader metadata = reader.GetMetadataReader();
                foreach (AssemblyReferenceHandle handle in metadata.AssemblyReferences)
                    dependencies.Add(metadata.GetString(metadata.GetAssemblyReference(handle).Name) + ".dll");
            }
            foreach (string dependency in dependencies)
            {
                string found = Locate(dependency, new[] { Path.GetDirectoryName(path) });
                if (File.Exists(found))
                    AddReferenceWithDependencies(found);
            }
        }

        static Assembly ResolveAssembly(object sender, ResolveEventArgs args)
        {
            string name = new AssemblyName(args.Name).Name;
            Assembly loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name);
            if (loaded != null)
                return loaded;
            string path;
            lock (knownPaths)
                path = knownPaths.FirstOrDefault(p => Path.GetFileNameWithoutExtension(p) == name && File.Exists(p));
            return path == null ? null : Assembly.LoadFrom(path);
        }

        class ReferenceItem : IVsaReferenceItem
        {
            public ReferenceItem(string name) { Name = name; }
            public string Name { get; private set; }
            public string AssemblyName { get; set; }
        }

        class CodeItem : IVsaCodeItem
        {
            public readonly List<KeyValuePair<string, string>> EventSources = new List<KeyValuePair<string, string>>();
            public CodeItem(string name) { Name = name; }
            public string Name { get; private set; }
            public string SourceText { get; set; }
            public void AddEventSource(string eventSourceName, string eventSourceType)
            {
                EventSources.Add(new KeyValuePair<string, string>(eventSourceName, eventSourceType));
            }
        }

        class VsaError : IVsaError
        {
            public VsaError(Diagnostic diagnostic)
            {
                Description = diagnostic.GetMessage();
                Line = diagnostic.Location.GetLineSpan().StartLinePosition.Line + 1;
            }
            public string Description { get; private set; }
            public int Line { get; private set; }
        }
    }
}
