' Collects the reasons an action is refused; it is allowed only when none were added.
Namespace Purchase
    Public NotInheritable Class GuardResult
        Public Property Reasons As New List(Of String)
        Public ReadOnly Property Allowed As Boolean
            Get
                Return Reasons.Count = 0
            End Get
        End Property
    End Class
End Namespace
