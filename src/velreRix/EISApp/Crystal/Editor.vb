' Declares the Editor class in the Crystal namespace; it has no members.
Namespace velreRix.EISApp.Crystal

    Public Class Editor

    End Class

End Namespace
