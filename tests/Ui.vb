''' <summary>
''' Reaches a window's controls as a user sees them, reads a refusal's message and gives the example
''' rows of the main window.
''' </summary>
Module Ui
    Function Find(Of T As Control)(root As Control, Optional match As Func(Of T, Boolean) = Nothing) As List(Of T)
        Dim found As New List(Of T)()
        For Each child As Control In root.Controls
            Dim typed = TryCast(child, T)
            If typed IsNot Nothing AndAlso (match Is Nothing OrElse match(typed)) Then found.Add(typed)
            found.AddRange(Find(child, match))
        Next
        Return found
    End Function

    Sub Press(root As Control, caption As String)
        Find(Of Button)(root, Function(b) b.Text = caption).Single().PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Presses a button that asks for a file, answers the file dialog with the path and each message
    ''' box with its default button, and gives the captions of the message boxes.
    ''' </summary>
    Function SaveAs(root As Control, caption As String, path As String) As List(Of String)
        Dim captions As New List(Of String)()
        Using answer As New Timer() With {.Interval = 100}
            AddHandler answer.Tick,
                Sub()
                    Dim shown = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                    If shown Is Nothing Then Return
                    Dim name = Find(Of ComboBox)(shown, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).SingleOrDefault()
                    If name Is Nothing Then captions.Add(shown.Text) Else name.Text = path
                    ' Clicked after the tick returns, since a timer does not tick again inside its own handler.
                    shown.BeginInvoke(New MethodInvoker(AddressOf shown.AcceptButton.PerformClick))
                End Sub
            answer.Start()
            Press(root, caption)
        End Using
        Return captions
    End Function

    Function Message(run As Action) As String
        Return Assert.Throws(Of ArgumentException)(run).Message
    End Function

    Function ExamplePieces() As List(Of Piece)
        Return New List(Of Piece) From {
            New Piece With {.Code = "A", .Width = 600, .Height = 400, .Quantity = 2},
            New Piece With {.Code = "B", .Width = 500, .Height = 300, .Quantity = 3},
            New Piece With {.Code = "C", .Width = 300, .Height = 200, .Quantity = 4}}
    End Function
End Module
