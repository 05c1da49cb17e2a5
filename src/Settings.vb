''' <summary>
''' Sealed class whose only member is an empty public constructor.
''' </summary>
Friend NotInheritable Class Settings

    Public Sub New()
    End Sub

End Class
