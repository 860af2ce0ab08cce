' Stand-in for the ADODB COM library: the Fields collection and Field that CDO hands out.
' A value set on a Field takes effect only after Fields.Update().
Namespace ADODB

    Public Class Field
        Public Property Value As Object
        Friend Saved As Object
    End Class

    Public Class Fields
        Private ReadOnly items As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim f As Field = Nothing
                If Not items.TryGetValue(CStr(Index), f) Then
                    f = New Field
                    items(CStr(Index)) = f
                End If
                Return f
            End Get
        End Property

        Public Sub Update()
            For Each f In items.Values
                f.Saved = f.Value
            Next
        End Sub

        ' The updated values, by field name.
        Friend Function Saved() As Dictionary(Of String, Object)
            Return items.Where(Function(p) p.Value.Saved IsNot Nothing).ToDictionary(Function(p) p.Key, Function(p) p.Value.Saved, StringComparer.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
