Imports PribeZo.MainModule

' AutoCompleteCombo completes the typed text to the first item that starts with it.
Public Class ComboTests
    Private Function Combo(ByVal text As String) As ComboBox
        Dim box As New ComboBox()
        box.Items.AddRange(New Object() {"Beta", "Alpha", "Alps"})
        box.Text = text
        box.SelectionStart = text.Length
        AutoCompleteCombo(box)
        Return box
    End Function

    <Fact>
    Public Sub CompletesToTheFirstMatchingItem()
        Dim box As ComboBox = Combo("al")
        Assert.Equal("Alpha", box.Text)
        Assert.Equal(2, box.SelectionStart)
    End Sub

    <Fact>
    Public Sub TakesBackACharacterThatMatchesNoItem()
        Dim box As ComboBox = Combo("alx")
        Assert.Equal("al", box.Text)
        Assert.Equal(2, box.SelectionStart)
    End Sub
End Class
