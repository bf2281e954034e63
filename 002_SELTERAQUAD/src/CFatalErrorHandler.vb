''' <summary>
''' Base for fatal-error handlers; by default, ErrorsResolved clears gbSuppressExceptionMessages.
''' </summary>
Public MustInherit Class CFatalErrorHandler

    Public MustOverride Sub HandleFatalError()

    Public Overridable Sub ErrorsResolved()
        ' unsuppress error messages
        gbSuppressExceptionMessages = False
    End Sub
End Class
