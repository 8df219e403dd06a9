' Stand-in for the SAF framework's parameter library (Mellaria.SAF.SAFParamsTypeLib): a tree of
' named values that the server and the module's objects hand each other.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(ByVal name As String) As Boolean
    End Interface

    ''' <summary>A node of the tree: its value and its named children, in the order they came.
    ''' Names are compared without case, and 1 and "1" name the same child.</summary>
    Public Class SAFParams
        Implements ISAFParams

        Public Value As Object
        Public ReadOnly Children As New Dictionary(Of String, SAFParams)(StringComparer.OrdinalIgnoreCase)

        Public Function Exists(ByVal name As String) As Boolean Implements ISAFParams.Exists
            Return Children.ContainsKey(name)
        End Function

        ''' <summary>The node at the path, made on the way when create is set, else Nothing.</summary>
        Public Function Node(ByVal path As IEnumerable(Of String), ByVal create As Boolean) As SAFParams
            Dim n As SAFParams = Me
            For Each p As String In path
                Dim c As SAFParams = Nothing
                If Not n.Children.TryGetValue(p, c) Then
                    If Not create Then Return Nothing
                    c = New SAFParams
                    n.Children(p) = c
                End If
                n = c
            Next
            Return n
        End Function
    End Class

End Namespace
