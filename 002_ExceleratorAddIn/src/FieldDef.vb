''' <summary>
''' Holds a caption, name and collection string and compares two instances by value: each of the
''' three strings is trimmed and lowercased first, and Equals returns True only when all three
''' match.
''' </summary>
Public Class FieldDef
    Implements IEquatable(Of FieldDef)

    Public Property Caption As String
    Public Property Name As String
    Public Property Collection As String

    Public Overloads Function Equals(ByVal other As FieldDef) As Boolean Implements IEquatable(Of FieldDef).Equals
        If Me.Caption.Trim.ToLower = other.Caption.Trim.ToLower _
            And Me.Name.Trim.ToLower = other.Name.Trim.ToLower _
                And Me.Collection.Trim.ToLower = other.Collection.Trim.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
