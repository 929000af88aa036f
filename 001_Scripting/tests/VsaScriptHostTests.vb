''' <summary>
''' Runs VsaScriptHost end to end. A VB host needs an empty module appended to scriptSrc before
''' AddCode, host objects are added with AddObject before Compile, and Invoke works only after
''' Compile. Compile and Invoke report problems in message boxes, so the tests run them through
''' Dialogs.Closing and check the captured captions and texts. Counter is the host object whose
''' Ticked event a script handles.
''' </summary>
Public Class Counter
    Public Event Ticked(ByVal amount As Integer)
    Public Sub Fire(ByVal amount As Integer)
        RaiseEvent Ticked(amount)
    End Sub
End Class

Public Class VsaScriptHostTests
    ''' <summary>
    ''' The appended empty module supplies the End Module that AddCode inserts before; without it
    ''' AddCode throws.
    ''' </summary>
    Private Shared Function VBHost(ByVal code As String) As VsaScriptHost
        Dim host As New VsaScriptHost("VB", "test://scripts/", "Scripts")
        host.scriptSrc = host.scriptSrc + "Module Scripts" + vbCrLf + "End Module" + vbCrLf
        host.AddCode(code)
        Return host
    End Function

    <Fact>
    Public Sub VBScriptMethodReturnsItsResult()
        Dim host = VBHost("Public Function Area(ByVal w As Integer, ByVal h As Integer) As Integer" + vbCrLf + "Return w * h" + vbCrLf + "End Function")
        host.Compile()
        Assert.Equal(Of Object)(42, host.Invoke("Scripts", "Area", New Object() {6, 7}))
        Dim debugged = VBHost("Public Function Two() As Integer" + vbCrLf + "Return 2" + vbCrLf + "End Function")
        Dim source = debugged.scriptSrc
        ' Turning Debug on rewrites scriptSrc to begin with #ExternalSource and writes the
        ' previous source to scriptpad\script.vb, as the next two asserts check.
        debugged.Debug = True
        Assert.StartsWith("#ExternalSource(", debugged.scriptSrc)
        Assert.Equal(source, IO.File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\scriptpad\script.vb"))
        ' An empty list means Compile showed no message box.
        Assert.Empty(Closing(AddressOf debugged.Compile))
        Assert.Equal(Of Object)(2, debugged.Invoke("Scripts", "Two", New Object() {}))
    End Sub

    <Fact>
    Public Sub JScriptNetScriptMethodReturnsItsResult()
        Dim host As New VsaScriptHost("JScript.NET", "test://scripts/", "Scripts")
        host.AddCode("namespace Scripts { public class Scripts { public static string Greet(string who) { return String.Concat(""hello "", who); } } }")
        host.Compile()
        Assert.Equal(Of Object)("hello you", host.Invoke("Scripts", "Greet", New Object() {"you"}))
    End Sub

    <Fact>
    Public Sub EachNameOfALanguageTakesThatLanguagesPath()
        ' "Visual Basic" and "VB" take the VB path, and "JScript" and "JScript.NET" take the
        ' JScript path.
        Dim vb As New VsaScriptHost("Visual Basic", "test://names/", "Calc")
        vb.scriptSrc = vb.scriptSrc + "Module Calc" + vbCrLf + "End Module" + vbCrLf
        vb.AddCode("Public Function Neg(ByVal x As Integer) As Integer" + vbCrLf + "Return -x" + vbCrLf + "End Function")
        Assert.Empty(Closing(AddressOf vb.Compile))
        Assert.Equal(Of Object)(-9, vb.Invoke("Calc", "Neg", New Object() {9}))
        Dim js As New VsaScriptHost("JScript", "test://names/", "Calc")
        js.AddCode("namespace Calc { public class Calc { public static int Three() { return 3; } } }")
        Assert.Empty(Closing(AddressOf js.Compile))
        Assert.Equal(Of Object)(3, js.Invoke("Calc", "Three", New Object() {}))
    End Sub

    <Fact>
    Public Sub ScriptHandlesTheEventsOfAHostObject()
        ' Handles counter.Ticked binds to the object that AddObject registers under the name
        ' "counter", so AddObject must run before Compile.
        Dim host = VBHost("Public Total As Integer" + vbCrLf +
                          "Sub OnTicked(ByVal amount As Integer) Handles counter.Ticked" + vbCrLf + "Total += amount" + vbCrLf + "End Sub" + vbCrLf +
                          "Public Function Read() As Integer" + vbCrLf + "Return Total" + vbCrLf + "End Function")
        Dim counter As Object = New Counter()
        host.AddObject("counter", "ScriptingTests.Counter", counter, GetType(Counter).Assembly.Location)
        host.Compile()
        CType(counter, Counter).Fire(5)
        CType(counter, Counter).Fire(3)
        ' Two events of 5 and 3 are summed in the script's Total, giving 8.
        Assert.Equal(Of Object)(8, host.Invoke("Scripts", "Read", New Object() {}))
    End Sub

    <Fact>
    Public Sub CompiledScriptCanBeInspected()
        Dim host = VBHost("Public Function One() As Integer" + vbCrLf + "Return 1" + vbCrLf + "End Function")
        host.Compile()
        Assert.Contains("One", host.Procedures.Select(Function(m) m.Name))
        ' Modules lists "scriptcode", and the compiled type is Scripts.Scripts, the module inside
        ' the Scripts root namespace.
        Assert.Equal(New String() {"scriptcode"}, host.Modules)
        Assert.NotNull(host.CompiledAssembly.GetType("Scripts.Scripts"))
        ' CompiledState holds the assembly image, whose first two bytes are the PE signature "MZ".
        Assert.Equal("MZ", Text.Encoding.ASCII.GetString(host.CompiledState, 0, 2))
    End Sub

    <Fact>
    Public Sub CompileErrorIsReportedWithItsLineAndThrows()
        Dim host = VBHost("Public Function Bad() As Integer" + vbCrLf + "Return undefinedName" + vbCrLf + "End Function")
        Dim thrown As Exception = Nothing
        ' Record.Exception captures the throw so that Closing can still return the message box
        ' Compile showed.
        Dim shown = Closing(Sub() thrown = Record.Exception(Sub() host.Compile()))
        Assert.Equal("Error in compilation", thrown.Message)
        Dim message = Assert.Single(shown)
        Assert.StartsWith("Compile Error: ", message)
        Assert.Contains("undefinedName", message)
        Assert.EndsWith("on line 4", message)
    End Sub

    <Fact>
    Public Sub InvokeFailuresFollowTheHostsRules()
        Dim host = VBHost("Public Function Boom() As Integer" + vbCrLf + "Throw New InvalidOperationException(""boom"")" + vbCrLf + "End Function")
        ' Before Compile the engine isn't running, so Invoke throws at once.
        Assert.Equal("Engine isn't running!", Assert.Throws(Of Exception)(Function() host.Invoke("Scripts", "Boom", Nothing)).Message)
        host.Compile()
        Assert.Equal("method not found", Assert.Throws(Of Exception)(Function() host.Invoke("Scripts", "Missing", Nothing)).Message)
        Dim result As Object = 1
        ' An exception inside the script is not rethrown: Invoke shows it in a message box and
        ' returns Nothing, and result starts at 1 so the Null check proves it was assigned.
        Dim shown = Closing(Sub() result = host.Invoke("Scripts", "Boom", New Object() {}))
        Assert.Null(result)
        Assert.Contains("boom", Assert.Single(shown))
    End Sub

    <Fact>
    Public Sub CodeGoesBeforeTheLastEndModuleAndLaterImportsGoAbove()
        Dim host As New VsaScriptHost("VB", "test://scripts/", "Scripts")
        host.scriptSrc = host.scriptSrc + "Module Scripts" + vbCrLf + "End Module" + vbCrLf
        host.AddCode("' first")
        host.AddCode("' second")
        host.AddObject("counter", "ScriptingTests.Counter", New Counter(), GetType(Counter).Assembly.Location)
        ' Added code keeps call order just above the last End Module, while the import for the
        ' Counter type's namespace goes to the very top.
        Assert.Equal("imports ScriptingTests" + vbCrLf + "imports System" + vbCrLf + "Module Scripts" + vbCrLf +
                     "' first" + vbCrLf + "' second" + vbCrLf + "End Module" + vbCrLf, host.scriptSrc)
        Dim bare As New VsaScriptHost("VB", "test://scripts/", "Scripts")
        ' Without an End Module, AddCode has no place to insert and throws
        ' ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() bare.AddCode("' lost"))
    End Sub
End Class
