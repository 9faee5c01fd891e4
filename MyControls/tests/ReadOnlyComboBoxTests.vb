Imports MyControls

Public Class ReadOnlyComboBoxTests
    '''<summary>Types keys as the user would: through the control's key handlers.</summary>
    Private Class TypedComboBox
        Inherits ReadOnlyComboBox
        ''' <summary>
        ''' Every key is still passed to OnKeyPress even after one goes unhandled, because AndAlso
        ''' only skips reading e.Handled; an empty string returns True.
        ''' </summary>
        Public Function Type(ByVal keys As String) As Boolean
            Dim handled As Boolean = True
            For Each key As Char In keys
                Dim e As New KeyPressEventArgs(key)
                OnKeyPress(e)
                handled = handled AndAlso e.Handled
            Next
            Return handled
        End Function
    End Class

    Private Function NewCombo(ByVal [readOnly] As Boolean) As TypedComboBox
        ' StartWith mode is what the first test relies on to match the typed keys against the
        ' start of each item.
        Dim combo As New TypedComboBox With {.ReadOnly = [readOnly], .SearchingMode = ReadOnlyComboBox.ReadOnlyComboBoxSearchingMode.StartWith}
        combo.Items.AddRange(New Object() {"1/2", "2/3", "11/12", "13/14"})
        ' Setting Text to "2/3" selects index 1, the starting point both tests check.
        combo.Text = "2/3"
        Return combo
    End Function

    <Fact>
    Public Sub ReadOnlyRefusesFreeTextAndSelectsTheItemStartingWithTheTypedKeys()
        Using combo = NewCombo(True)
            Assert.Equal(1, combo.SelectedIndex)
            Assert.True(combo.Type("1"))
            Assert.Equal("1/2", combo.SelectedItem)
            ' The keys "1" then "3" add up to "13": no item starts with "3" alone, so "13/14" is
            ' expected rather than "1/2".
            Assert.True(combo.Type("3"))
            Assert.Equal("13/14", combo.SelectedItem)
            ' No item starts with "13x", yet the key is still swallowed and the text stays
            ' unchanged.
            Assert.True(combo.Type("x"))
            Assert.Equal("13/14", combo.Text)
        End Using
    End Sub

    <Fact>
    Public Sub NotReadOnlyLetsTheKeysThrough()
        Using combo = NewCombo(False)
            ' When the box is editable, the key is left unhandled and the selection does not move.
            Assert.False(combo.Type("1"))
            Assert.Equal("2/3", combo.SelectedItem)
        End Using
    End Sub
End Class
