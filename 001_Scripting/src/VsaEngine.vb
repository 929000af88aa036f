' Hosts one script in a VSA engine, in Visual Basic or JScript, and runs its public shared methods
' through reflection. VsaScriptHost holds the engine and a single code item named "scriptcode". It
' builds that item's source text by prepending imports and inserting code, adds assembly
' references, then compiles and runs the engine. VsaSite is the engine's site: it returns the
' instances that AddObject registered as event sources, and it shows compiler errors in message
' boxes. Add code, objects and references before Compile, because Invoke and Procedures read the
' loaded assembly.
Option Strict On
Imports Microsoft.Vsa, System.Reflection, System.IO, System.Text
Imports Microsoft.VisualBasic


Public Class VsaScriptHost


    ''' <summary>
    ''' Created by createEngine for the chosen language; every other member goes through it.
    ''' </summary>
    Private myEngine As IVsaEngine
    Private myItems As IVsaItems
    Private myScript As IVsaCodeItem
    Private mySite As VsaSite
    Private tempSrc As String
    Private systemRef As IVsaReferenceItem
    Private tempRef As IVsaReferenceItem
    Private ImportsScript As String
    'compiled state variables
    Private IsCompiled As Boolean
    ''' <summary>
    ''' Filled only by SaveCompiledState in the CompiledState getter.
    ''' </summary>
    Private myPE As Byte()
    Private myPDB As Byte()
    'The compiled state
    Public ReadOnly Property CompiledState() As Byte()
        Get
            ' Errors are ignored, so the getter returns whatever myPE held before, or Nothing if
            ' nothing was ever saved.
            Try
                myEngine.SaveCompiledState(myPE, myPDB)
            Catch ex As Exception
            End Try
            Return myPE
        End Get
    End Property
    'Language
    Private languageValue As String
    Public ReadOnly Property Language() As String
        Get
            Return languageValue
        End Get
    End Property
    ''' <summary>
    ''' Reads and replaces the whole source of the single code item; AddCode, setupImports and
    ''' setupDebug all rewrite the script through this property.
    ''' </summary>
    Public Property scriptSrc() As String
        Get
            Return myScript.SourceText
        End Get
        Set(ByVal Value As String)
            myScript.SourceText = Value
        End Set
    End Property
    'Script Procedures
    Public ReadOnly Property Procedures() As MethodInfo()
        Get
            ' Starts the engine on demand so that myEngine.Assembly is available.
            If myEngine.IsRunning = False Then
                Run()
            End If
            ' The type name repeats the root namespace, so namespace "Scripts" gives
            ' "Scripts.Scripts"; GetType ignores case and throws if the type is absent.
            Dim moduleName As String = myEngine.RootNamespace + "." + myEngine.RootNamespace
            Dim mymodule As Type = myEngine.Assembly.GetType(moduleName, True, True)
            Return mymodule.GetMethods(BindingFlags.Public Or BindingFlags.Static)
        End Get
    End Property

    'Script Modules
    Dim tempModules(0) As String
    ''' <summary>
    ''' Always returns a one-element array holding "scriptcode", the name of the code item created
    ''' in the constructor.
    ''' </summary>
    Public ReadOnly Property Modules() As String()
        Get
            Try
                tempModules(0) = "scriptcode"
            Catch ex As Exception
            End Try
            Return tempModules
        End Get
    End Property
    'SRC Debugging
    Private debugValue As Boolean
    ''' <summary>
    ''' setupDebug runs only when the value changes from False to True, so setting True twice does
    ''' not wrap the source a second time.
    ''' </summary>
    Public Property Debug() As Boolean
        Get
            Return debugValue
        End Get
        Set(ByVal Value As Boolean)
            ' Setting it to True writes the script to a file and maps the source to it.
            If Value And Not debugValue Then setupDebug(Value)
            debugValue = Value
        End Set
    End Property

    'Reflection
    Public ReadOnly Property CompiledAssembly() As Assembly
        Get
            Return myEngine.Assembly
        End Get
    End Property
    ''' <summary>
    ''' createEngine throws for an unknown language, and that exception is not caught here; only a
    ''' VsaException from engine setup is caught.
    ''' </summary>
    Public Sub New(ByVal scriptlanguage As String, ByVal Moniker As String, ByVal [NameSpace] As String)
        'Create the engine and intialize it.
        Try
            languageValue = scriptlanguage
            createEngine()
            myEngine.RootMoniker = Moniker
            myEngine.Site = New VsaSite()
            mySite = CType(myEngine.Site, VsaSite)

            myEngine.InitNew()
            myEngine.RootNamespace = [NameSpace]
            myEngine.Name = [NameSpace]
        Catch ex As VsaException
        End Try

        'create the items container
        myItems = myEngine.Items
        'create the script item
        If Language <> "JScript.NET" And Language <> "JScript" Then
            ' VB code items are created as modules and JScript items without flags.
            myScript = CType(myItems.CreateItem("scriptcode", VsaItemType.Code, VsaItemFlag.Module), IVsaCodeItem)
        Else
            myScript = CType(myItems.CreateItem("scriptcode", VsaItemType.Code, VsaItemFlag.None), IVsaCodeItem)
        End If
        ' The System reference and "imports System" are added for every script, before any user
        ' code.
        AddReference("System", "System.dll")
        setupDebug(Debug)
        setupImports("System")
        IsCompiled = False
    End Sub
    ''' <summary>
    ''' For VB, Code is inserted just before the last "End Module", so it lands inside the module;
    ''' if that text is absent, LastIndexOf gives -1 and Insert throws. For JScript, Code is
    ''' appended at the end.
    ''' </summary>
    Public Sub AddCode(ByVal Code As String)
        tempSrc = scriptSrc
        If Language <> "JScript.NET" And Language <> "JScript" Then
            scriptSrc = tempSrc.Insert(tempSrc.LastIndexOf("End Module"), Code + vbCrLf)
        Else
            scriptSrc = scriptSrc + Code + vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Registers the event source on the code item and stores Instance in the site under Name. It
    ''' references the assembly under the item name Name + "Ref" and imports the first segment of
    ''' Type, so "System.Windows.Forms.Form" imports "System".
    ''' </summary>
    Public Sub AddObject(ByVal Name As String, ByVal Type As String, ByRef Instance As Object, ByVal AssemblyName As String, Optional ByVal Events As Boolean = True)
        myScript.AddEventSource(Name, Type)
        mySite.AddEvent(Name, Type, Instance, True)
        AddReference(Name + "Ref", AssemblyName)
        setupImports(Type.Split("."c)(0))
    End Sub


    Public Sub AddReference(ByVal Name As String, ByVal AssemblyName As String)
        Try
            ' Reference item names must be unique within the engine; a VsaException is rethrown as
            ' a plain Exception.
            tempRef = CType(myItems.CreateItem(Name, VsaItemType.Reference, VsaItemFlag.None), IVsaReferenceItem)
            tempRef.AssemblyName = AssemblyName
        Catch ex As VsaException
            Throw New Exception("Couldn't add Assembly")
        End Try
    End Sub
    ''' <summary>
    ''' A running engine is reset before recompiling; after a successful compile Run loads the new
    ''' assembly. A False result and a VsaException both surface as "Error in compilation".
    ''' </summary>
    Public Overloads Sub Compile()
        If myEngine.IsRunning Then
            myEngine.Reset()
        End If
        Try
            If myEngine.Compile() Then
                Run()

            Else
                Throw New Exception("Error in compilation")
            End If
        Catch ex As VsaException
            Throw New Exception("Error in compilation", ex)
        End Try
    End Sub

    ''' <summary>
    ''' ModuleName is qualified with RootNamespace. The method is found by name alone and invoked
    ''' with no target, so it must be shared. Any exception it throws is shown in a message box, and
    ''' Nothing is returned.
    ''' </summary>
    Public Function Invoke(ByVal ModuleName As String, ByVal MethodName As String, ByVal Arguments() As Object) As Object
        Dim eenum As System.Collections.IEnumerator
        Dim permissions As New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.ControlEvidence)
        ' Reading Assembly.Evidence needs ControlEvidence. The assert is reverted once the evidence
        ' is read, so it does not cover the script method called below.
        permissions.Assert()
        ' The engine must already be running, normally through Compile, before its assembly and
        ' evidence can be read.
        If myEngine.IsRunning = False Then
            Throw New Exception("Engine isn't running!")
        End If
        eenum = myEngine.Assembly.Evidence.GetEnumerator
        System.Security.CodeAccessPermission.RevertAssert()
        Dim fullModuleName As String = myEngine.RootNamespace + "." + ModuleName
        Dim ret As Object = Nothing
        Dim meth As MethodInfo
        Dim mymodule As Type
        Try
            mymodule = myEngine.Assembly.GetType(fullModuleName, True, True)
        Catch ex As VsaException
            Throw New Exception("Unable to get assembly named " + fullModuleName)
        End Try

        ' GetMethod without parameter types returns Nothing for a missing name and throws when the
        ' name is overloaded.
        meth = mymodule.GetMethod(MethodName)

        If meth Is Nothing Then
            Throw New Exception("method not found")
        End If
        Try
            ret = meth.Invoke(Nothing, Arguments)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return ret
    End Function

    Public Sub Run()
        Try
            myEngine.Run()
        Catch ex As VsaException
            Throw New Exception("Unable to run the engine")
        End Try
    End Sub
    Private Sub createEngine()
        ' Only these four language strings are accepted; Language is compared with them exactly,
        ' case included.
        Select Case Language
            Case "VB", "Visual Basic"
                myEngine = New Microsoft.VisualBasic.Vsa.VsaEngine()
            Case "JScript", "JScript.NET"
                myEngine = New Microsoft.JScript.Vsa.VsaEngine()
            Case Else
                Throw New Exception("Unknown Engine")
        End Select
    End Sub
    ''' <summary>
    ''' Uses "imports" for VB and "import" for JScript. Each call prepends its line, so the latest
    ''' import is first: "System" gives "imports System" plus a line break.
    ''' </summary>
    Private Sub setupImports(ByVal Type As String)
        If Language = "VB" Or Language = "Visual Basic" Then
            ImportsScript = "imports"
        Else
            ImportsScript = "import"
        End If
        ImportsScript = ImportsScript + " " + Type
        ImportsScript += vbCrLf
        scriptSrc = ImportsScript + scriptSrc
    End Sub
    Private Sub setupDebug(ByVal state As Boolean)
        Dim scriptpath As String
        Dim scriptdir As String
        If state = True Then

            scriptpath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\scriptpad\script.vb"
            scriptdir = Path.GetDirectoryName(scriptpath)
            If Directory.Exists(scriptdir) = False Then
                Directory.CreateDirectory(scriptdir)
            End If
            Dim fstream As New FileStream(scriptpath, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim sw As New StreamWriter(fstream, New UnicodeEncoding)
            sw.Write(scriptSrc)
            sw.Close()
            fstream.Close()
            scriptSrc = "#ExternalSource(""" + scriptpath + """,1)" + vbCrLf + scriptSrc
            scriptSrc = scriptSrc + vbCrLf + "#End ExternalSource" + vbCrLf

        End If
    End Sub

End Class

Public Class VsaSite
    Implements IVsaSite
    ''' <summary>
    ''' Keyed by the Name given to AddObject; a duplicate name makes Add throw, which AddEvent
    ''' reports in a message box.
    ''' </summary>
    Private eventInstances As New Hashtable()
    Public Sub New()
        MyBase.New()

    End Sub
    Function AddEvent(ByVal Name As String, ByVal type As String, ByRef Instance As Object, ByVal Events As Boolean) As Object
        Try

            Me.eventInstances.Add(Name, Instance)
        Catch ex As Exception
            MsgBox("Couldn't add event instance to the hashtable")

        End Try
    End Function

    Public Sub GetCompiledState(ByRef pe() As Byte, ByRef debugInfo() As Byte) Implements IVsaSite.GetCompiledState
        'already have pe and pdb

    End Sub

    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements IVsaSite.GetEventSourceInstance
        Try
            ' Looked up by event source name; the Hashtable indexer returns Nothing for a missing
            ' key rather than throwing.
            Return eventInstances(eventSourceName)
        Catch ex As Exception
            Throw New Exception("couldn't find the instance")
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing, because no global items are ever added to the engine.
    ''' </summary>
    Public Function GetGlobalInstance(ByVal name As String) As Object Implements IVsaSite.GetGlobalInstance

    End Function

    Public Sub Notify(ByVal notify As String, ByVal info As Object) Implements IVsaSite.Notify

    End Sub

    Public Function OnCompilerError(ByVal [error] As Microsoft.Vsa.IVsaError) As Boolean Implements Microsoft.Vsa.IVsaSite.OnCompilerError
        ' Shows the error description and the line number reported by the engine.
        MsgBox([error].Description + "on line " + CType([error].Line, String), MsgBoxStyle.Exclamation, "Compile Error")
        ' True asks the engine to go on reporting the other errors.
        Return True
    End Function
End Class
