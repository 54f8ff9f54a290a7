''' <summary>
''' Stores a caption, name and collection and tests two instances for equality, ignoring surrounding
''' whitespace and letter case, so " Orders" and "orders" count as the same caption.
''' </summary>
Public Class FormDef
    Implements IEquatable(Of FormDef)

    Public Property Caption As String
    Public Property Name As String
    Public Property Collection As String

    Public Overloads Function Equals(ByVal other As FormDef) As Boolean Implements IEquatable(Of FormDef).Equals
        If Me.Caption.Trim.ToLower = other.Caption.Trim.ToLower _
            And Me.Name.Trim.ToLower = other.Name.Trim.ToLower _
                And Me.Collection.Trim.ToLower = other.Collection.Trim.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function


End Class
