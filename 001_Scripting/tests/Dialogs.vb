' Closes the message boxes that an action shows, and returns their captions and texts.
Public Module Dialogs
    Public Function Closing(ByVal action As Action) As List(Of String)
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread only while messages are pumped, and a modal
        ' message box pumps them, so each tick can close the box the action waits on.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' ToList copies the forms first, because closing one changes
                                   ' OpenForms during the loop.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                       shown.Add(f.Text + ": " + If(text Is Nothing, "", CStr(text.GetValue(f))))
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return shown
    End Function
End Module
