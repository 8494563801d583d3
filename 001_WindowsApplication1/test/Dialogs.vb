''' <summary>
''' Drives a program's windows from a timer on the test's own thread, the one that runs their
''' modal loops.
''' </summary>
Public Module Dialogs
    ''' <summary>Runs the program's entry point, reads its main form once it is shown, and closes it.</summary>
    Public Function Started(Of T As Form)(read As Func(Of T, String)) As String
        Dim seen As String = Nothing
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each shown In Application.OpenForms.OfType(Of T).ToArray()
                                           seen = read(shown)
                                           shown.Close()
                                       Next
                                   End Sub
            timer.Start()
            GetType(T).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
        End Using
        Return seen
    End Function

    ''' <summary>
    ''' Runs click and answers the modal dialogs it opens: a file dialog gets fileName (or is
    ''' cancelled when there is none) and a message box is closed after its text is kept (Mono's
    ''' message box holds it in the internal UIAMessage).
    ''' </summary>
    Public Function Answer(click As Action, Optional fileName As String = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub() CloseDialogs(messages, fileName)
            timer.Start()
            click()
        End Using
        Return messages
    End Function

    Private Sub CloseDialogs(messages As List(Of String), fileName As String)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not f.Modal Then Continue For
            Dim message = f.GetType().GetProperty("UIAMessage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If message IsNot Nothing Then
                messages.Add(message.GetValue(f))
                f.DialogResult = DialogResult.OK
            ElseIf fileName Is Nothing Then
                f.DialogResult = DialogResult.Cancel
            Else
                FileNameBox(f).Text = fileName
                CType(f.AcceptButton, Button).PerformClick()
            End If
        Next
    End Sub

    Private Function FileNameBox(parent As Control) As ComboBox
        For Each c As Control In parent.Controls
            Dim box = TryCast(c, ComboBox)
            If box IsNot Nothing AndAlso box.DropDownStyle = ComboBoxStyle.DropDown Then Return box
            box = FileNameBox(c)
            If box IsNot Nothing Then Return box
        Next
        Return Nothing
    End Function
End Module
