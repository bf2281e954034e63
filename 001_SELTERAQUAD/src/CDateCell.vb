''' <summary>
''' Cell holding a date fixed at construction and reporting it through CurrentDateValue.
''' </summary>
Public Class CDateCell
    Inherits CCell

    Private mValue As DateTime
    Friend Sub New(value As DateTime)
        mValue = value
    End Sub
    Public Overrides ReadOnly Property CurrentDateValue As Date
        Get
            Return mValue
        End Get
    End Property

End Class
