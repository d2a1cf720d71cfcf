''' <summary>
''' Answers the modal windows that the code under test opens: a timer on the test's own thread
''' waits for the window and hands it to the test's answer.
''' </summary>
Friend Module Dialogs
    ''' <summary>
    ''' Runs answer once condition holds, polling from the test's thread; after 10 seconds it runs
    ''' anyway, so that a test fails on its asserts instead of waiting for ever.
    ''' </summary>
    Friend Sub WhenReady(ByVal condition As Func(Of Boolean), ByVal answer As Action)
        Dim timer As New Timer With {.Interval = 50}
        Dim giveUp As Date = Date.Now.AddSeconds(10)
        AddHandler timer.Tick, Sub()
                                   If Not condition() AndAlso Date.Now < giveUp Then Return
                                   timer.Dispose()
                                   answer()
                               End Sub
        timer.Start()
    End Sub

    Friend Function OpenWindow(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(window) window.Visible)
    End Function

    ''' <summary>Runs action while answer is given the first open window of type T.</summary>
    Friend Sub AnswerWindow(Of T As Form)(ByVal action As Action, ByVal answer As Action(Of T))
        WhenReady(Function() OpenWindow(Of T)() IsNot Nothing, Sub() answer(OpenWindow(Of T)()))
        action()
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
