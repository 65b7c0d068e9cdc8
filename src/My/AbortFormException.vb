' Exception subclass with only a parameterless constructor and no extra data.
Namespace My

    Friend Class AbortFormException
        Inherits Exception

        Public Sub New()
        End Sub

    End Class

End Namespace
