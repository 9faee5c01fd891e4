'''<summary>A ComboBox whose text can be read-only: the user picks from the list and cannot type free
'''text; a typed key selects an item according to SearchingMode.</summary>
Public Class ReadOnlyComboBox
    Inherits ComboBox

    Public Enum ReadOnlyComboBoxSearchingMode
        '''<summary>The typed keys select the first item whose text starts with them.</summary>
        StartWith
    End Enum

    Private _ReadOnly As Boolean
    Private _SearchingMode As ReadOnlyComboBoxSearchingMode = ReadOnlyComboBoxSearchingMode.StartWith
    Private _Typed As String = ""
    Private _LastKeyTime As Date

    Public Property [ReadOnly]() As Boolean
        Get
            Return _ReadOnly
        End Get
        Set(ByVal value As Boolean)
            _ReadOnly = value
        End Set
    End Property

    Public Property SearchingMode() As ReadOnlyComboBoxSearchingMode
        Get
            Return _SearchingMode
        End Get
        Set(ByVal value As ReadOnlyComboBoxSearchingMode)
            _SearchingMode = value
        End Set
    End Property

    '''<summary>Setting the text of an item selects that item.</summary>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            Dim index As Integer = FindStringExact(value)
            If index >= 0 Then SelectedIndex = index Else MyBase.Text = value
        End Set
    End Property

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If _ReadOnly AndAlso (e.KeyCode = Keys.Delete OrElse (e.Control AndAlso (e.KeyCode = Keys.V OrElse e.KeyCode = Keys.X))) Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Not _ReadOnly Then Return
        e.Handled = True
        If Char.IsControl(e.KeyChar) Then Return
        ' Keys typed within a second of each other make one search text.
        If Now - _LastKeyTime > TimeSpan.FromSeconds(1) Then _Typed = ""
        _LastKeyTime = Now
        _Typed &= e.KeyChar
        For i As Integer = 0 To Items.Count - 1
            If GetItemText(Items(i)).StartsWith(_Typed, StringComparison.CurrentCultureIgnoreCase) Then
                SelectedIndex = i
                Exit For
            End If
        Next
        SelectAll()
    End Sub
End Class
