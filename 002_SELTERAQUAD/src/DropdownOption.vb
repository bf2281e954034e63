''' <summary>
''' Holds one dropdown entry: a display description and a value typed as Integer, Double or String,
''' chosen by the constructor that is used. Each typed accessor checks the recorded type first and
''' calls InternalError when asked for a different one. The numeric constructors also store the
''' number converted to text in the string field.
''' </summary>
Friend Class DropdownOption
  Private myIntegerValue As Integer
  Private myDoubleValue As Double
  Private myStringValue As String
  Private myDescription As String

  Enum DropdownType
    None = 0
    IntegerDropdown = 1
    DoubleDropdown = 2
    StringDropdown = 3
  End Enum

  Private myType As DropdownType

  Public Sub New(ByVal strDescription As String, ByVal iValue As Integer)
    myIntegerValue = iValue
    ' The Integer is implicitly converted to text here, so 5 is stored as "5". StringValue still
    ' rejects an Integer option, so this copy cannot be read through it.
    myStringValue = iValue
    myDescription = strDescription
    myType = DropdownType.IntegerDropdown
  End Sub

  Public Sub New(ByVal strDescription As String, ByVal dValue As Double)
    myDoubleValue = dValue
    ' The Double is converted to text using the current culture, so 2.5 may be stored as "2,5".
    myStringValue = dValue
    myDescription = strDescription
    myType = DropdownType.DoubleDropdown
  End Sub

  Public Sub New(ByVal strDescription As String, ByVal sValue As String)
    myStringValue = sValue
    myDescription = strDescription
    myType = DropdownType.StringDropdown
  End Sub

  Public ReadOnly Property IntegerValue As Integer
    Get
      ' An option built from a Double or a String ends up here, because only the Integer
      ' constructor sets IntegerDropdown.
      If myType <> DropdownType.IntegerDropdown Then
        InternalError("Invalid Value type. Expected an Integer.")
      End If
      Return myIntegerValue
    End Get
  End Property

  Public ReadOnly Property DoubleValue As Double
    Get
      If myType <> DropdownType.DoubleDropdown Then
        InternalError("Invalid Value type. Expected a Double.")
      End If
      Return myDoubleValue
    End Get
  End Property

  Public ReadOnly Property StringValue As String
    Get
      If myType <> DropdownType.StringDropdown Then
        InternalError("Invalid Value type. Expected a String.")
      End If
      Return myStringValue
    End Get
  End Property
  Public ReadOnly Property Description As String
    Get
      Return myDescription
    End Get
  End Property
End Class
