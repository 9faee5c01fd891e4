Namespace TreeListView.Enums

    ''' <summary>Border drawn around a TreeListView.</summary>
    Public Enum BorderStyle_PA
        None = 0
        FixedSingle = 1
        Fixed3D = 2
    End Enum

End Namespace
