' Stand-in of the host framework: its params object, a tree of named values.

Namespace SAFParamsTypeLib

    Public Class SAFParams
        Implements ISAFParams

        ''' <summary>
        ''' The node's own value; Nothing until one is set.
        ''' </summary>
        Friend Value As Object
        ''' <summary>
        ''' The children in the order they were added; names ignore case.
        ''' </summary>
        Friend ReadOnly Children As New List(Of SAFParams)

        ''' <summary>
        ''' The node's name under its parent ("" for a root).
        ''' </summary>
        Public ReadOnly Property Name As String = ""

        Public Sub New(Optional ByVal name As String = "")
            Me.Name = name
        End Sub

        Public Function Exists(ByVal key As String) As Boolean Implements ISAFParams.Exists
            Return Child(key, False) IsNot Nothing
        End Function

        Friend Function Child(ByVal key As String, ByVal create As Boolean) As SAFParams
            Dim node = Children.Find(Function(c) String.Equals(c.Name, key, StringComparison.OrdinalIgnoreCase))
            If node Is Nothing AndAlso create Then
                node = New SAFParams(key)
                Children.Add(node)
            End If
            Return node
        End Function

    End Class

End Namespace
