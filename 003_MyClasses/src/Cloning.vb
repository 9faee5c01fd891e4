Imports System.Reflection

Friend Module Cloning
    ''' <summary>
    ''' Copy a source (object orig) to a destination (object copy),
    ''' recursively if necessary. An object met again on the way, as in a cycle, gets the copy
    ''' already made of it.
    ''' </summary>
    Public Sub Clone(orig As Object, ByRef copy As Object, Optional copies As Runtime.CompilerServices.ConditionalWeakTable(Of Object, Object) = Nothing)
        ' A null source gives a null copy.
        If orig Is Nothing Then
            copy = Nothing
            Exit Sub
        End If

        ' Value types and strings are assigned as is and their fields are never walked.
        If orig.GetType.IsValueType OrElse orig.GetType Is Type.GetType("System.String") Then
            copy = orig
            Exit Sub
        ElseIf copies IsNot Nothing AndAlso copies.TryGetValue(orig, copy) Then
            Exit Sub
        Else
            ' Needs a parameterless constructor, which may be private. A type without one makes
            ' CreateInstance throw.
            copy = Activator.CreateInstance(orig.GetType, True)
        End If
        If copies Is Nothing Then copies = New Runtime.CompilerServices.ConditionalWeakTable(Of Object, Object)
        copies.Add(orig, copy)

        ' Get fields, including private ones; a base class's private fields come only from that
        ' class itself, so each class of the chain is asked.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly
        Dim fld As FieldInfo = Nothing
        ' Public fields are left to the second loop below.
        Dim fields As New List(Of FieldInfo)
        Dim declaring As Type = orig.GetType()
        Do While declaring IsNot Nothing
            fields.AddRange(declaring.GetFields(flags))
            declaring = declaring.BaseType
        Loop
        For i As Integer = 0 To fields.Count - 1
            fld = fields(i)
            If (fld.FieldType.GetInterface("ICloneable") IsNot Nothing) Then
                ' If the field inherits from ICloneable, use native cloning function
                If fld.FieldType IsNot copy.GetType.DeclaringType Then
                    Dim c As ICloneable = CType(fld.GetValue(orig), ICloneable)
                    If c IsNot Nothing Then
                        fld.SetValue(copy, c.Clone())
                    Else
                        fld.SetValue(copy, Nothing)
                    End If
                Else
                    fld.SetValue(copy, fld.GetValue(orig))
                End If
            Else
                ' If the field is not inherited from ICloneable, call this function
                Dim fieldCopy As Object = fld.GetValue(orig)
                Clone(fld.GetValue(orig), fieldCopy, copies)
                fld.SetValue(copy, fieldCopy)
            End If
        Next

        ' Public instance fields only: constants and other statics belong to no copy.
        Dim publicFields As FieldInfo() = orig.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
        For Each pfld As FieldInfo In publicFields
            If (pfld.FieldType.GetInterface("ICloneable") IsNot Nothing) Then
                ' If the field inherits from ICloneable, use native cloning function
                If pfld.FieldType IsNot copy.GetType.DeclaringType Then
                    Dim c As ICloneable = CType(orig.GetType.GetField(pfld.Name).GetValue(orig), ICloneable)
                    If c IsNot Nothing Then
                        pfld.SetValue(copy, c.Clone())
                    Else
                        pfld.SetValue(copy, Nothing)
                    End If
                Else
                    pfld.SetValue(copy, pfld.GetValue(orig))
                End If
            Else
                ' If the field is not inherited from ICloneable, call this function
                Dim fieldCopy As Object = pfld.GetValue(orig)
                Clone(pfld.GetValue(orig), fieldCopy, copies)
                pfld.SetValue(copy, fieldCopy)
            End If

        Next
    End Sub
End Module
