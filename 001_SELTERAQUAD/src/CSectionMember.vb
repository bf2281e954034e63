' Base class for every member of a section: it holds the member's validated ID, its parent section
' and its syntax-file line, and defines the hooks that derived members override for values, grid
' cells, controls, validation, data-file reading and writing and mapper layers. The public
' ReadDataFromFile, ReadDataFromFileComplete and WriteDataToFile wrappers call the protected On*
' hooks only when the member is enabled or its parent data file has WriteAllData set, and then
' clear IsDirty. Each value and grid accessor throws by default, so callers may use only the ones
' a derived class overrides. GetMapperLayer runs GetMapperLayer_Worker on gMainForm's thread.
Imports SELTERAMapper
Imports System.Diagnostics

Public MustInherit Class CSectionMember
    Inherits CEnableTargetImplementer

    'programmer convention: This class is never used directly except as an abstract
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' -1 means no line is known, and ErrorMessageHint then leaves the line part out.
    ''' </summary>
    Friend Property SyntaxFileLineNumber As Integer = -1
    ''' <summary>
    ''' Set True by every successful assignment through the ID setter, whoever the caller is.
    ''' </summary>
    Friend Property IDSpecifiedInSyntaxFile As Boolean

    Friend Const nVERTICAL_MARGIN As Integer = 5
    Friend Const nLEFT_MARGIN As Integer = 5
    Friend Const nRIGHT_MARGIN As Integer = 10
    Friend Const nHORIZONTAL_GAP As Integer = 5
    Friend Const nCOLUMN_ONE_WIDTH As Integer = 120
    Friend Const nCOLUMN_TWO_WIDTH As Integer = 170
    Friend Const nCOLUMN_TWO_WIDTH_WIDE_CONTROL As Integer = 255

    Friend Const nSUBSECTION_VERTICAL_MARGIN As Integer = 10
    Friend Const nSUBSECTION_BORDER_MARGIN As Integer = 5

#Region "Properties"

#Region "ID"

    Private mID As String
    ''' <summary>
    ''' Example: "Depth_2" passes, while "2Depth", "my-id" and "" fail because they start with a
    ''' digit, contain a hyphen or have no letter.
    ''' </summary>
    Const ID_REGEX As String = "^[A-Za-z][A-Za-z0-9_]*$"
    Public Property ID As String
        Get
            Return mID
        End Get
        Set(Value As String)
            ' Both checks run before anything is stored, so a rejected value leaves mID and
            ' IDSpecifiedInSyntaxFile unchanged.
            If Not System.Text.RegularExpressions.Regex.IsMatch(Value, ID_REGEX) Then
                Throw New ConstraintException("ID (" & Value & ") is invalid." & vbCrLf & "ID can only use alphanumeric characters and underscores and must start with a letter" & ErrorMessageHint())
            End If
            ' ParentSection must be assigned before ID. Any member the section already returns for
            ' this value counts as a clash.
            If Not ParentSection.GetMember(Value, False) Is Nothing Then
                Throw New ConstraintException("ID """ & Value & """ must be unique within the section" & ErrorMessageHint())
            End If
            IDSpecifiedInSyntaxFile = True
            mID = Value
        End Set
    End Property

#End Region

#Region "ParentSection"

    Public Property ParentSection As CSection

#End Region

#End Region

    Protected Friend Overrides Function ErrorMessageHint() As String
        Dim sReturnValue As String = ""
        If ID <> "" Then sReturnValue = " (member '" & ID & "' "
        If SyntaxFileLineNumber <> -1 Then
            If sReturnValue = "" Then sReturnValue = " ("
            sReturnValue = sReturnValue & "near syntax file line #" & TrimStr(SyntaxFileLineNumber)
        End If
        If sReturnValue <> "" Then sReturnValue = sReturnValue & ") "
        Return sReturnValue
    End Function

#Region "Methods called from CSection"

#Region "Data value properties for members with a single value"

    ''' <summary>
    ''' The single-value accessors below all throw unless a derived class overrides the one that
    ''' matches its data type, so using the wrong one fails at run time, not at compile time.
    ''' </summary>
    Public Overridable Property CurrentStringValue As String
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(Value As String)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property

    Public Overridable Property CurrentDoubleValue As Double
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(Value As Double)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property

    Public Overridable Property CurrentIntegerValue As Integer
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(Value As Integer)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property

    Public Overridable Property CurrentBooleanValue As Boolean
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(Value As Boolean)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property

    Public Overridable Property CurrentDateValue As Date
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(Value As Date)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property

    Public Overridable Property CurrentHourValue As Integer
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
        Set(Value As Integer)
            Throw New Exception("This property cannot be used for this member.")
        End Set
    End Property

#End Region

#Region "Data value properties for members with multiple values, displayed in a Grid"

    ''' <summary>
    ''' Grid-style members override these accessors instead, and the single-value members leave them
    ''' throwing.
    ''' </summary>
    Public Overridable ReadOnly Property GetRowCount As Integer
        Get
            Throw New Exception("This property cannot be used for this member.")
        End Get
    End Property

    Overridable Function Cell(ByVal Row As Integer, ByVal Col As Integer) As CCell
        Throw New Exception("This property cannot be used for this member.")
    End Function

    Overridable Function Cell(ByVal CellID As String) As CCell
        Throw New Exception("This property cannot be used for this member.")
    End Function

#End Region

#Region "Controls and Grids"

    ''' <summary>
    ''' There is no usable default, so each derived member that is laid out on a form must override
    ''' this. nTop and nPreferredColumnTwoLeft are ByRef so the override can pass updated values
    ''' back to the caller.
    ''' </summary>
    Overridable Sub CreateControls(ByVal container As System.Windows.Forms.Control, ByRef nTop As Integer, ByRef nPreferredColumnTwoLeft As Integer)
        Throw New NotImplementedException("Derived classes must implement CreateControls")
    End Sub

    ''' <summary>
    ''' An optional hook; the empty default suits members that have nothing to realign.
    ''' </summary>
    Overridable Sub AdjustColumnTwoLeft(ByVal nColumnTwoLeft As Integer, ByRef nWidthForHorizontalScrollbar As Integer)

    End Sub

#End Region

    Public Property IsDirty As Boolean = False

    Public Sub ReadDataFromFile(ByVal file As CAbstractTextFile)
        ' The hook is skipped for a disabled member unless the parent data file has WriteAllData
        ' set, which CUpgrader sets on the files it copies between so that disabled members are
        ' still transferred.
        If Enabled Or ParentSection.ParentDataFileContents.WriteAllData Then
            OnReadDataFromFile(file)
        End If
        ' IsDirty is cleared even when the hook was skipped, so after any load or save the member
        ' reports no unsaved changes.
        IsDirty = False
    End Sub

    Public Sub ReadDataFromFileComplete()
        If Enabled Or ParentSection.ParentDataFileContents.WriteAllData Then OnReadDataFromFileComplete()
        IsDirty = False
    End Sub

    Public Sub WriteDataToFile(ByVal file As CAbstractTextFile)
        If Enabled Or ParentSection.ParentDataFileContents.WriteAllData Then OnWriteDataToFile(file)
        IsDirty = False
    End Sub

    Protected Overridable Sub OnReadDataFromFile(ByVal file As CAbstractTextFile)
        '... empty default
    End Sub

    Protected Overridable Sub OnReadDataFromFileComplete()
        '... empty default
    End Sub

    Protected Overridable Sub OnWriteDataToFile(ByVal file As CAbstractTextFile)
        '... empty default
    End Sub

    Public Overridable Sub ResetData()
        '... empty default
    End Sub

    ''' <summary>
    ''' The base throws, so every concrete member must supply its own validation.
    ''' </summary>
    Public Overridable Function IsValid(ByRef sMessage As String, ByRef ctr As System.Windows.Forms.Control) As Boolean
        Throw New NotImplementedException("Derived classes must implement IsValid")
    End Function

    Public Overridable Sub OnSyntaxFileReadComplete()
        '... empty default
    End Sub

#End Region

#Region "Handling mapper data"

    Public Overridable Function IsMapperLayer() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Control.Invoke blocks until the delegate has run on the thread that owns gMainForm, so
    ''' mapperLayer is set before the return. An exception in the worker is traced with the layer
    ''' type and the hint, rethrown, and reaches the caller through Invoke.
    ''' </summary>
    Public Function GetMapperLayer() As ILayer
        Dim mapperLayer As ILayer = Nothing
        gMainForm.Invoke(Sub()
                             Try
                                 mapperLayer = GetMapperLayer_Worker()
                             Catch e As Exception
                                 Trace.TraceError("Error in CSectionMember.GetMapperLayer(" & Str(MapperLayerType) & ")" & ErrorMessageHint() & vbCrLf & e.ToString())
                                 Throw
                             End Try
                         End Sub)
        Return mapperLayer
    End Function

    ''' <summary>
    ''' The default returns no layer, which matches the default IsMapperLayer of False.
    ''' </summary>
    Protected Overridable Function GetMapperLayer_Worker() As ILayer
        Return Nothing
    End Function

    Property MapperLayerName As String = Nothing

    Property MapperLayerType As System.Int16 = 0

    Property MapperLayerZOrder As Integer = 0

#End Region

End Class
