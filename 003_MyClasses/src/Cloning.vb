Imports System.Reflection

Friend Module Cloning
    ''' <summary>
    ''' Copy a source (object orig) to a destination (object copy),
    ''' recursively if necessary.
    ''' </summary>
    Public Sub Clone(orig As Object, ByRef copy As Object)
        ' A null source gives a null copy.
        If orig Is Nothing Then
            copy = Nothing
            Exit Sub
        End If

        ' Value types and strings are assigned as is and their fields are never walked.
        If orig.GetType.IsValueType OrElse orig.GetType Is Type.GetType("System.String") Then
            copy = orig
            Exit Sub
        Else
            ' Needs a parameterless constructor, which may be private. A type without one makes
            ' CreateInstance throw.
            copy = Activator.CreateInstance(orig.GetType, True)
        End If

        ' Get fields, including private ones.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim fld As FieldInfo = Nothing
        ' Public fields are left to the second loop below.
        Dim fields As FieldInfo() = orig.GetType().GetFields(flags)
        For i As Integer = 0 To fields.Length - 1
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
                Dim copy_val As New Object()
                copy_val = fld.GetValue(orig)
                Clone(fld.GetValue(orig), copy_val)
                fld.SetValue(copy, copy_val)
            End If
        Next

        ' With no flags, GetFields returns public static and instance fields, so public statics
        ' are written too.
        Dim public_fields As FieldInfo() = orig.GetType.GetFields()
        For Each pfld As FieldInfo In public_fields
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
                Dim copy_val As New Object()
                copy_val = pfld.GetValue(orig)
                Clone(pfld.GetValue(orig), copy_val)
                pfld.SetValue(copy, copy_val)
            End If

        Next
    End Sub
End Module
