' Stand-in for the SAF framework's params library (see README.md): a named node with a value and
' ordered named children; For Each over a node gives its children.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable
        Property Name As String
        Property Value As Object
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mChildren As New List(Of ISAFParams)

        Public Property Name As String = "" Implements ISAFParams.Name
        Public Property Value As Object Implements ISAFParams.Value

        ''' <summary>The child of that name (names ignore case); made when create is True.</summary>
        Public Function Child(childName As String, create As Boolean) As SAFParams
            For Each c As SAFParams In mChildren
                If String.Equals(c.Name, childName, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            If Not create Then Return Nothing
            Dim n As New SAFParams With {.Name = childName}
            mChildren.Add(n)
            Return n
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mChildren.GetEnumerator()
        End Function
    End Class

End Namespace
