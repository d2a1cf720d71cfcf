''' <summary>
''' Answers the modal windows that the code under test opens: a timer on the test's own thread
''' finds the window and hands it to the test's answer.
''' </summary>
Friend Module Dialogs
    ''' <summary>Runs action while answer is given the first open window of type T; with no action, answers later.</summary>
    Friend Sub AnswerWindow(Of T As Form)(ByVal action As Action, ByVal answer As Action(Of T))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim window As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If window Is Nothing OrElse Not window.Visible Then Return
                                   timer.Stop()
                                   answer(window)
                               End Sub
        timer.Start()
        If action Is Nothing Then Return
        Try
            action()
        Finally
            timer.Dispose()
        End Try
    End Sub

    ''' <summary>Runs action, closes the message boxes it shows and returns their texts.</summary>
    Friend Function MessagesOf(ByVal action As Action) As List(Of String)
        Dim messages As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return messages
    End Function
End Module
