// Stand-in for Microsoft.Vsa (Visual Studio for Applications), which no registry serves:
// only the types and members that the Scripting library calls.
using System;
using System.Reflection;

namespace Microsoft.Vsa
{
    public enum VsaItemType { Reference, AppGlobal, Code }

    public enum VsaItemFlag { None, Module, Class }

    public interface IVsaItem
    {
        string Name { get; }
    }

    public interface IVsaCodeItem : IVsaItem
    {
        string SourceText { get; set; }
        void AddEventSource(string eventSourceName, string eventSourceType);
    }

    public interface IVsaReferenceItem : IVsaItem
    {
        string AssemblyName { get; set; }
    }

    public interface IVsaItems
    {
        IVsaItem CreateItem(string name, VsaItemType itemType, VsaItemFlag itemFlag);
    }

    public interface IVsaError
    {
        string Description { get; }
        int Line { get; }
    }

    public interface IVsaSite
    {
        void GetCompiledState(ref byte[] pe, ref byte[] debugInfo);
        object GetEventSourceInstance(string itemName, string eventSourceName);
        object GetGlobalInstance(string name);
        void Notify(string notify, object info);
        bool OnCompilerError(IVsaError error);
    }

    public interface IVsaEngine
    {
        IVsaSite Site { get; set; }
        string RootMoniker { get; set; }
        string RootNamespace { get; set; }
        string Name { get; set; }
        IVsaItems Items { get; }
        bool IsRunning { get; }
        Assembly Assembly { get; }
        void InitNew();
        bool Compile();
        void Run();
        void Reset();
        void SaveCompiledState(out byte[] pe, out byte[] debugInfo);
    }

    /// <summary>
    /// This stub carries only a message, whereas the Microsoft.Vsa exception also has an ErrorCode
    /// property of the VsaError enumeration.
    /// </summary>
    public class VsaException : Exception
    {
        public VsaException(string message) : base(message) { }
    }
}
