' Declares the Viewer class in the Crystal namespace; it has no members.
Imports System.Windows.Forms
Imports System.CodeDom.Compiler
Imports System.Security.Permissions

Namespace velreRix.EISApp.Crystal

    Public Class Viewer
    End Class

End Namespace
