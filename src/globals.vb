''' <summary>
''' Shared helpers: boolToString gives "TRUE" or "FALSE" for command replies, and NthField returns a
''' 1-based field after a case-insensitive split.
''' </summary>
Public Module Globals

    Function boolToString(ByVal inBool As Boolean) As String
        If inBool = True Then
            boolToString = "TRUE"
        Else
            boolToString = "FALSE"
        End If
    End Function

    Function NthField(ByVal expression As String, ByVal separator As String, ByVal fieldNum As Integer) As String
        Dim fields() As String = Split(expression, separator, -1, CompareMethod.Text)
        Return fields(fieldNum - 1)
    End Function
End Module
