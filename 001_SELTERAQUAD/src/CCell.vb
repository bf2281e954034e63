''' <summary>
''' Holds one typed cell value. Each accessor of the base class throws unless a subclass overrides
''' it. CStringCell, CDoubleCell and CIntegerCell each store a single value given at construction
''' and expose it through the matching accessor only. Reading any other accessor throws, and none of
''' these subclasses supplies CurrentDateValue.
''' </summary>
Public MustInherit Class CCell
    Protected Sub New()

    End Sub

    Public Overridable ReadOnly Property CurrentStringValue() As String
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentDoubleValue() As Double
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentIntegerValue() As Integer
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentDateValue() As DateTime
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
    End Property
End Class

Public Class CStringCell : Inherits CCell
    Private mValue As String

    ''' <summary>
    ''' Friend, so these cells can only be created within the same assembly.
    ''' </summary>
    Friend Sub New(ByVal value As String)
        MyBase.New()
        mValue = value
    End Sub

    Public Overrides ReadOnly Property CurrentStringValue() As String
        Get
            Return mValue
        End Get
    End Property

End Class

Public Class CDoubleCell : Inherits CCell
    Private mValue As Double

    Friend Sub New(ByVal value As Double)
        MyBase.New()
        mValue = value
    End Sub

    Public Overrides ReadOnly Property CurrentDoubleValue() As Double
        Get
            Return mValue
        End Get
    End Property


End Class

Public Class CIntegerCell : Inherits CCell
    Private mValue As Integer

    Friend Sub New(ByVal value As Integer)
        MyBase.New()
        mValue = value
    End Sub

    Public Overrides ReadOnly Property CurrentIntegerValue() As Integer
        Get
            Return mValue
        End Get
    End Property
End Class
