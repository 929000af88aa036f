' Hosts a small VB script: adds a function to its module, compiles it and calls it.
Module Program
    Sub Main()
        Dim host As New VsaScriptHost("VB", "example://scripts/", "Scripts")
        host.scriptSrc = host.scriptSrc + "Module Scripts" + vbCrLf + "End Module" + vbCrLf
        host.AddCode("Public Function Area(ByVal width As Integer, ByVal height As Integer) As Integer" + vbCrLf +
                     "    Return width * height" + vbCrLf +
                     "End Function")
        host.Compile()
        Console.WriteLine("Area(6, 7) = " & host.Invoke("Scripts", "Area", New Object() {6, 7}).ToString())
    End Sub
End Module
