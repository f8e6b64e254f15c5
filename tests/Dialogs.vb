Friend Module Dialogs
    ''' <summary>
    ''' Runs action while a WinForms timer closes, as its user would, each message box and main
    ''' window that shows; answers those windows in order.
    ''' </summary>
    Friend Function Dismissing(action As Action) As List(Of Form)
        Dim closed As New List(Of Form)
        Using timer As New Windows.Forms.Timer()
            AddHandler timer.Tick, Sub()
                                       For Each shown In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso (TypeOf f Is VelneTecFMain OrElse f.GetType().DeclaringType Is GetType(MessageBox))).ToList()
                                           closed.Add(shown)
                                           shown.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return closed
    End Function
End Module
