''' <summary>
''' Declares Integer-backed enumerations whose members carry explicit consecutive codes from zero,
''' fixing each member's number regardless of order.
''' </summary>
Public Enum ArrayColumnDataTypeEnum As Integer
    FloatingPointData = 0
    IntegerData = 1
    StringData = 2
    OptionData = 3
    FilePathData = 4
    FilePathBrowseButton = 5
    DirectoryPathData = 6
    DirectoryPathBrowseButton = 7
    DateData = 8
    NonDisplayData = 9
End Enum

Public Enum ArrayColumnMapperTypeEnum As Integer
    _None = 0
    X = 1
    Y = 2
    Name = 3
    Diameter = 4
    Elevation = 5
    Depth = 6
    Width = 7
End Enum

Public Enum CTextMemberStyle As Integer
    gnUNSET_INVALID = 0
    gnFREE_TEXT = 1
    gnFLOAT = 2
    gnINTEGER = 3
    gnFILE_PATH = 4
    gnDIRECTORY_PATH = 5
End Enum

Public Enum CurrentFileBehaviourEnum As Integer
    PromptToSaveIfNecessary = 0
    OmitFileIfNoMatchingFile = 1
    DisableMenuIfNoMatchingFile = 2
End Enum

Public Enum ExpressionTokenType As Integer
    Invalid = 0
    ''' <summary>
    ''' Brackets let the reserved word Operator serve as a member name.
    ''' </summary>
    [Operator] = 1
    Operand = 2
    LeftParenthesis = 3
    RightParenthesis = 4
End Enum

''' <summary>
''' Names overlap ArrayColumnDataTypeEnum but codes differ: FloatingPointData is 1 here, 0 there.
''' </summary>
Public Enum GridCellDataTypeEnum As Integer
    ReadOnlyData = 0
    FloatingPointData = 1
    IntegerData = 2
    StringData = 3
    FilePathData = 4
End Enum

Public Enum GridCellMapperTypeEnum As Integer
    ''' <summary>
    ''' Zero is _None, the default of an unassigned variable.
    ''' </summary>
    _None = 0
    XMin = 1
    XMax = 2
    YMin = 3
    YMax = 4
End Enum
