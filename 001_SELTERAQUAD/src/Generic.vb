Option Strict On
Option Explicit On

Imports System.IO

Public Module Generic


#Region "Private Variable Declarations"

  ''' <summary>
  ''' Process-wide state, set by InitialiseAppProperties and SetAppINIFile.
  ''' </summary>
  Private msAppPath As String
  Private msAppExeName As String

  Private msAppINIFile As String

  Private Const GW_ENABLEDPOPUP As Long = 6

  ''' <summary>
  ''' Excel and Surfer use separate sections with the same key name.
  ''' </summary>
  Private Const msINI_EXCEL_SECTION As String = "Excel"
  Private Const msINI_EXECL_INSTALLED As String = "Installed"
  Private Const msINI_SURFER_SECTION As String = "Surfer"
  Private Const msINI_SURFER_INSTALLED As String = "Installed"

  Private Declare Auto Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr

#End Region

#Region "User Interface"

  ''' <summary>Return the control which has the focus, not just a container control (e.g. Form)</summary>
  ''' <param name="ctr">Control to find focussed child control of</param>
  ''' <returns>The child of ctr with the Focus</returns>
  Public Function FindFocussedControl(ByVal ctr As Windows.Forms.Control) As Windows.Forms.Control
    Dim ctrLoop As Object = ctr
    Do While TypeOf ctrLoop Is Windows.Forms.ContainerControl
      Dim ctrContainer As Windows.Forms.ContainerControl = CType(ctrLoop, Windows.Forms.ContainerControl)
      ' Descends through nested ContainerControls such as a Form or UserControl via ActiveControl.
      ' If a level has no active control, the loop ends on Nothing and Nothing is returned.
      ctrLoop = ctrContainer.ActiveControl
    Loop
    Return CType(ctrLoop, Windows.Forms.Control)
  End Function

  ''' <summary>Check if a standard modal popup Form is open.
  ''' Doesn't detect non-modal Form, or modal ones which are closing.</summary>
  Public Function IsAPopupWindowOpen() As Boolean

    ' All handles are gathered first so the second loop can exclude any popup that is a form in
    ' OpenForms, whatever its position in the collection.
    Dim lHandles As New List(Of IntPtr)
    'Store the main window handles of all currently open forms
    For Each oItem As Windows.Forms.Form In My.Application.OpenForms
      lHandles.Add(oItem.Handle)
    Next
    'Check if any other non-closing windows have these forms as their owners
    'Not foolproof, but should catch most cases
    For Each oItem As Windows.Forms.Form In My.Application.OpenForms
      Dim hWndLastActivePopup As IntPtr = GetWindow(oItem.Handle, GW_ENABLEDPOPUP)
      ' When a window owns no enabled popup, GetWindow with GW_ENABLEDPOPUP returns the window
      ' itself, hence the comparison with oItem.Handle. Popups that are themselves open Forms of
      ' this application are excluded by the list, so only other windows, such as message boxes or
      ' common dialogs, count.
      If hWndLastActivePopup <> IntPtr.Zero And hWndLastActivePopup <> oItem.Handle And Not lHandles.Contains(hWndLastActivePopup) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>Given two controls, exchange their TabIndex properties</summary>
  ''' <param name="ctrOne">Control to swap with ctrTwo</param>
  ''' <param name="ctrTwo">Control to swap with ctrOne</param>
  Public Sub SwapTabIndexValues(ByVal ctrOne As Windows.Forms.Control, ByVal ctrTwo As Windows.Forms.Control)

    Dim iThis As Integer = ctrOne.TabIndex
    ctrOne.TabIndex = ctrTwo.TabIndex
    ctrTwo.TabIndex = iThis

  End Sub

#End Region

#Region "String conversion"

  ''' <summary> CDbl doesn't do format-strict conversion, so if you pass CDbl the string "2D" it still returns a number. 
  ''' If the argument is not a valid number then Double.Parse throws an exception which this routine passes through.
  ''' </summary>
  Public Function StrictCDbl(ByVal sValue As String) As Double
    ' Float allows a sign, decimal point, exponent and surrounding whitespace, but no thousands
    ' separators, and uses the current culture's decimal separator. "2D" throws FormatException.
    Return Double.Parse(sValue, System.Globalization.NumberStyles.Float)
  End Function

  Public Function StrictCInt(ByVal sValue As String) As Integer
    ' Parses with the current culture, allowing only whitespace and a sign. Values outside the
    ' Integer range throw OverflowException.
    Return Integer.Parse(sValue)
  End Function

#End Region

#Region "Validation"

  Public Enum NumberTypeEnum
    OnlyIntegers
    IntegersAndReals
  End Enum

  ''' <summary>
  ''' Returns "" when the entry is acceptable, otherwise a localised message. An empty entry is an
  ''' error only if bTrapEmpty is True.
  ''' </summary>
  Public Function ManualRangeCheck(ByVal sUserValue As String, _
                                   ByVal dMin As Double, _
                                   ByVal dMax As Double, _
                                   ByVal bTrapEmpty As Boolean, _
                                   ByVal nNumberType As NumberTypeEnum) _
                                   As String


    '  v4.4.1 to deal with entries such as 2e, which look like an exponential string notation construction
    '  with the exponent missing.  When parsing fails, if the value ends with e then the error message says
    '  that the exponent is missing, otherwise it reports an invalid real number.

    Dim dNum As Double
    Dim nTextPosition As Integer
    Dim sError As String = ""

    ' A lone decimal separator, "-" or "-" followed by the separator is what a user types before
    ' the digits, so these count as an empty entry rather than an invalid number.
    If sUserValue = DPDelimiter() Or sUserValue = "-" Or sUserValue = "-" & DPDelimiter() Then
      sUserValue = ""
    End If

    If sUserValue = "" Then
      If bTrapEmpty Then
        sError = Translations.gRM.ExpandTranslation(1117, dMin, dMax)
      End If
    Else
      ' From here any runtime error jumps to the handler and is reported as an invalid number,
      ' including StrictCDbl rejecting text that IsNumeric accepted.
      On Error GoTo ManualRangeCheckHandler

      ' IsNumeric is looser than Double.Parse, so it only screens out text that is plainly not a
      ' number. StrictCDbl makes the final decision.
      If IsNumeric(sUserValue) Then
        dNum = StrictCDbl(sUserValue)

        ' CompareMethod.Text makes the search case-insensitive, so "E" is found as well as "e".
        ' InStr returns the 1-based position, or 0 if there is none.
        nTextPosition = InStr(1, sUserValue, "e", CompareMethod.Text) ' look for exponential format

        If nTextPosition > 0 Then
          ' A zero written in exponential form, e.g. "0e5", is replaced by a fixed zero text. The
          ' messages and the integer test below then see that text, not what was typed.
          If dNum = 0.0 Then
            sUserValue = Format(0.0, "0.0E0")
          End If
        End If

        If dNum < dMin Then
          sError = Translations.gRM.ExpandTranslation(1118, sUserValue, dMin)
        ElseIf dNum > dMax Then
          sError = Translations.gRM.ExpandTranslation(1119, sUserValue, dMax)
        Else
          ' The integer test runs only once the range checks pass, so a range message takes
          ' precedence. Integer.TryParse needs plain integer text, so "1e2" or "3.0" fail here
          ' although their values are whole.
          If nNumberType = NumberTypeEnum.OnlyIntegers Then
            Dim u As Integer
            Dim b As Boolean = Integer.TryParse(sUserValue, u)
            If Not b Then
              sError = Translations.gRM.ExpandTranslation(10600, sUserValue)
            End If
          End If

        End If
      Else
        ' IsNumeric says no..
        ' Work out why in the error handler
        GoTo ManualRangeCheckHandler
      End If

    End If

    ' This return keeps the handler below from running on the success path.
    Return sError

ManualRangeCheckHandler:
    nTextPosition = InStr(1, sUserValue, "e", CompareMethod.Text)

    ' The length equals the position of the first "e" only when the text ends with it. For "2e"
    ' the length is 2 and the position is 2, so the missing-exponent message is chosen. With no
    ' "e" the position is 0, which never equals the length of a non-empty entry.
    If Len(sUserValue) = nTextPosition Then
      sError = Translations.gRM.LoadResString(1120)
    Else
      sError = Translations.gRM.LoadResString(1121)
    End If

    ' The general message for the entry comes first, then a blank line, then the specific reason.
    sError = Translations.gRM.ExpandTranslation(1122, sUserValue) & _
             vbNewLine & vbNewLine & sError

    Return sError

  End Function

  ''' <summary>Split a Tag of the form min/max/helpline into its parts. A Tag without "/" is just a help line.
  ''' The min and max parts are reformatted for display in the help line.</summary>
  Public Sub ParseTag(ByVal objTag As Object, ByRef min As String, ByRef max As String, ByRef helpline As String)
    ' Anything that is not a String, including Nothing, clears all three outputs.
    If Not TypeOf objTag Is String Then
      helpline = ""
      min = ""
      max = ""
      Return
    End If

    Dim sTag As String
    Dim nFirst As Integer
    Dim nSecond As Integer
    Dim sObjTag As String = DirectCast(objTag, String)
    sTag = sObjTag

    If sTag = "" Then
      min = ""
      max = ""
      helpline = ""
    Else
      nFirst = InStr(1, sTag, "/")
      ' With no "/" only helpline is assigned. Min and max keep whatever values the caller passed
      ' in.
      If nFirst = 0 Then
        helpline = sTag
      Else
        nSecond = InStr(nFirst + 1, sTag, "/")
        ' With a single "/" the max runs to the end of the tag and helpline is not assigned, so it
        ' keeps the caller's value.
        If nSecond = 0 Then
          nSecond = Len(sTag) + 1
        Else
          helpline = Mid(sTag, nSecond + 1, 65535)
        End If
        min = Left(sTag, nFirst - 1)
        ' For "0/100/Enter a value", nFirst is 2 and nSecond is 6, so max is 3 characters long,
        ' "100", and helpline is "Enter a value".
        max = Mid(sTag, nFirst + 1, nSecond - nFirst - 1)
        min = sFormatNumberForHelpline(min)
        max = sFormatNumberForHelpline(max)
      End If
    End If
  End Sub

  ''' <summary>Reformat a numeric string for display in a help line, using exponential notation for very small or very large values.
  ''' Returns the string as it is if it isn't a number.</summary>
  ''' <param name="sIn">String to reformat</param>
  ''' <returns>The reformatted string</returns>
  Private Function sFormatNumberForHelpline(ByVal sIn As String) As String
    Dim dParsed As Double
    'Try to convert the string to a double. If it fails, return the string as is
    If Double.TryParse(sIn, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dParsed) Then
      ' And binds tighter than Or, so this reads: 0 < d < 0.0001, or -0.0001 < d < 0, or |d| >
      ' 1000000. Zero itself falls through to CStr. For example, 0.00005 and 2000000 get
      ' exponential form and 0.5 does not.
      If dParsed > 0.0 And dParsed < 0.0001 Or dParsed < 0.0 And dParsed > -0.0001 Or dParsed > 1000000.0 Or dParsed < -1000000.0 Then
        Return Format(dParsed, "#.####e+00") 'return the reformatted string
      Else
        ' CStr formats with the current culture, so the displayed text can use "," even though the
        ' tag used ".".
        Return CStr(dParsed)
      End If
    Else
      Return sIn 'return the string as-is if it couldn't be parsed to a double 
    End If
  End Function

#End Region

#Region "Path/Filename Functions"

  ''' <summary>Return a path for a file on disc, adding a trailing backslash if there's not one there already</summary>
  ''' <param name="sPath">A string containing a path that will have a final backslash appended if there's not one there already</param>
  Public Function PathWithBackslash(ByVal sPath As String) As String
    Dim obj As New selteraGeneric.StringUtilities
    Return obj.PathWithBackslash(sPath)
  End Function

  ''' <summary>Remove the enclosing quotation marks from a string</summary>
  Public Function RemoveQuotesFromPath(ByVal sInput As String) As String
    Dim sQuote As String = """"
    Dim sEnd As String = Trim(sInput)

    ' Only a matching pair at both ends is removed, and the text inside is trimmed again.
    If Len(sEnd) > 1 And Left(sEnd, 1) = sQuote And Right(sEnd, 1) = sQuote Then
      sEnd = Mid(sEnd, 2, Len(sEnd) - 2)
      RemoveQuotesFromPath = Trim(sEnd)
    Else
      RemoveQuotesFromPath = sEnd
    End If
  End Function

  ''' <summary>Add quotes to a string, removing existing quotes first so that they're not doubled up</summary>
  Public Function AddQuotesToPath(ByVal sInput As String) As String
    Dim bClean As Boolean
    Dim sQuote As String = """"
    Dim sEnd As String
    Dim sTrimmed As String

    'Take out any quotes already there
    sEnd = Trim(sInput)

    ' Empty or all-blank input returns "" rather than a pair of quotes.
    If Len(sEnd) = 0 Then
      AddQuotesToPath = ""
      Exit Function
    Else
      Do
        ' One call strips only one outer pair, so the loop repeats until a pass removes nothing.
        ' For ""C:\x"", pass one gives "C:\x", pass two gives C:\x, pass three makes no change,
        ' and the result is "C:\x".
        sTrimmed = RemoveQuotesFromPath(sEnd)

        bClean = (Len(sEnd) = Len(sTrimmed))

        sEnd = sTrimmed
      Loop Until bClean
    End If

    AddQuotesToPath = sQuote & sEnd & sQuote

  End Function

#End Region

#Region "Application Setup and Paths"

  ''' <summary>Return the name of the current executing EXE program, optionally removing VSHOST's .vshost</summary>
  ''' <param name="bRemoveVSHOSTWhenDebugging">If True, then name.vshost will be returned as just "name".</param>
  ''' <returns>File name without extension of CurrentProcess.MainModule from System.Diagnostics.Process, with .vshost removed if required</returns>
  Public Function sAppExeName(Optional ByVal bRemoveVSHOSTWhenDebugging As Boolean = True) As String

    Dim sPath As String = Diagnostics.Process.GetCurrentProcess.MainModule.FileName
    sPath = IO.Path.GetFileNameWithoutExtension(sPath)
    ' The suffix test ignores case, so "QUAD3.vshost" becomes "QUAD3". GetFileNameWithoutExtension
    ' has already removed ".exe".
    If bRemoveVSHOSTWhenDebugging AndAlso LCase(Right(sPath, Len(".vshost"))) = ".vshost" Then
      sPath = Left(sPath, Len(sPath) - Len(".vshost"))
    End If

    Return sPath

  End Function

  ''' <summary>Load variables with the app paths</summary>
  ''' <param name="sAppPath">Optional path, defaults to the calling assembly's directory</param>
  ''' <param name="sExeName">Optional exe name, e.g. QUAD3, defaults to current executing file</param>
  Public Sub InitialiseAppProperties(Optional ByVal sAppPath As String = "", Optional ByVal sExeName As String = "")
    Dim obj As New selteraGeneric.INI

    If sAppPath = "" Then
      ' GetCallingAssembly is the assembly of the method that called this one, not this module's.
      ' CodeBase is a file URI, so it is converted to a path and unescaped, e.g. %20 back to a
      ' space.
      Dim sCodeBase As String = Reflection.Assembly.GetCallingAssembly.CodeBase
      Dim oUriBuilder As New UriBuilder(sCodeBase)
      Dim sPath As String = Uri.UnescapeDataString(oUriBuilder.Path)
      sAppPath = PathWithBackslash(IO.Path.GetDirectoryName(sPath))
    End If

    If sExeName = "" Then
      sExeName = sAppExeName()
    End If

    Trace.WriteLine("InitialiseAppProperties: sAppPath=" & sAppPath & ", sExeName=" & sExeName)

    msAppPath = sAppPath
    msAppExeName = sExeName
    obj.InitialiseAppProperties(sAppPath, sExeName)

  End Sub

  ''' <summary>Return the application path</summary>
  ''' <returns>Path as set in InitialiseAppProperties</returns>
  Public Function AppPath() As String
    Return PathWithBackslash(msAppPath)
  End Function

  Public Function AppINIFile() As String
    ' An unset String field is Nothing, which compares equal to "" in VB, so this catches the
    ' not-yet-set case.
    If msAppINIFile = "" Then
      Throw New Exception("AppINIFile called before SetMainINIFile has been called")
    End If
    Return msAppINIFile
  End Function

  Public Function bAppINIFileKnown() As Boolean
    Return (msAppINIFile <> "")
  End Function

  ''' <summary>For filenames stored in the ini file only, turn relative (e.g. ".\Raw") paths into absolute paths, with paths known relative to the ini file. <br/>
  ''' INI file must be set before calling this function.</summary>
  Public Function FixPathFromAppINI(ByVal sPathFromINI As String) As String
    Dim sINIFullPath As String
    ' AppINIFile throws if SetAppINIFile has not been called yet.
    sINIFullPath = Trim(System.IO.Path.GetDirectoryName(AppINIFile()))
    ' Path.Combine returns the second argument unchanged when it is rooted, so absolute paths in
    ' the INI file pass through. A relative value is not normalised: ".\Raw" with the INI file in
    ' C:\Q gives "C:\Q\.\Raw".
    Return IO.Path.Combine(sINIFullPath, Trim(sPathFromINI))
  End Function

  Public Sub SetAppINIFile(ByVal sINIFilePath As String)
    If sINIFilePath = "" Then
      Throw New Exception("INI file path cannot be blank")
    End If
    ' The first non-blank path is accepted. In API mode it can be replaced at any time. Otherwise
    ' later calls must give the same path, compared ignoring case, or an exception is thrown.
    ' Different spellings of the same file, such as relative and absolute, count as different
    ' paths.
    If msAppINIFile = "" Then
      'First call here is fine
      Trace.WriteLine("SetMainINIFile: setting INI path to '" & sINIFilePath & "'")
      msAppINIFile = sINIFilePath
    ElseIf gnQuadMode = QuadModeEnum.gnAPI_MODE Then
      Trace.WriteLine("SetMainINIFile: setting INI path to new setting '" & sINIFilePath & "'")
      msAppINIFile = sINIFilePath
    ElseIf UCase(msAppINIFile) <> UCase(sINIFilePath) Then
      'Second call must be with exactly the same path
      Throw New Exception("INI file path must only be set once. " _
                          & "sINIFilePath=" & sINIFilePath & ",msAppINIPath=" & msAppINIFile)
    Else
      Trace.WriteLine("SetMainINIFile: repeated call with same INI path, no effect")
    End If
  End Sub

  Public Sub WindowActivateAndRestore(ByVal hWndToActivate As IntPtr)
    ' ToInt32 throws OverflowException for a handle outside the Int32 range.
    WindowActivateAndRestore(hWndToActivate.ToInt32)
  End Sub
  Public Sub WindowActivateAndRestore(ByVal hWndToActivate As Integer)
    Dim obj As New selteraGeneric.VisualUtilities
    obj.WindowActivateAndRestore(hWndToActivate)
  End Sub

  ''' <summary>Restore a window which is minimised. No effect if not minimised</summary>
  ''' <param name="hWndToActivate">Window handle of the window to restore if minimised</param>
  Public Sub RestoreWindow(ByVal hWndToActivate As IntPtr)
    RestoreWindow(hWndToActivate.ToInt32)
  End Sub
  Public Sub RestoreWindow(ByVal hWndToActivate As Integer)
    Dim obj As New selteraGeneric.VisualUtilities
    obj.RestoreWindow(hWndToActivate)
  End Sub

#End Region

#Region "Localisation and Internationalisation"

  ''' <summary>Return the local decimal place delimiter (. or ,)</summary>
  Public Function DPDelimiter() As String
    Dim obj As New selteraGeneric.StringUtilities
    Return obj.DPDelimiter
  End Function

#End Region

#Region "INI Reading and Writing"

  ''' <summary>Read in a boolean variable from a section in an .INI file.</summary>
  ''' <param name="INIFile"> .ini file name, eg QUAD3.ini
  ''' </param>
  ''' <param name="SectionHeader"> The section header in the .INI file which contains the variable, eg [Settings]</param>
  ''' <param name="VarName">The name of the variable to be read, eg Drives.</param>
  ''' <param name="bDefault">The value to assign to the variable if the variable is not found in the .INI file</param>
  ''' <returns>A boolean returning the value of the variable. If the INI file or the section are not found then it returns the default value. 
  ''' A boolean entry is either 0 meaning false, or 1 meaning true.</returns>
  Public Function GetBooleanFromINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal bDefault As Boolean = False) As Boolean
    Dim obj As New selteraGeneric.INI
    Return obj.GetBooleanFromINI(INIFile, SectionHeader, VarName, bDefault)
  End Function

  ''' <summary>Write a boolean variable to an .INI file.</summary>
  Public Function PutBooleanToINI(ByVal INIFile As String, ByVal SectionHeader As String, _
                      ByVal VarName As String, ByVal bEntry As Boolean) As Boolean

    Dim obj As New selteraGeneric.INI
    Return obj.PutBooleanToINI(INIFile, SectionHeader, VarName, bEntry)

  End Function

  ''' <summary>Attempt to read a string variable from an ini file, return sDefault if not present</summary>
  ''' <param name="INIFile">Full path of the ini file, e.g. C:\SELTERA\QUAD.ini</param>
  ''' <param name="SectionHeader">The name of the section in the file to look for the variable in, e.g. "Paths"</param>
  ''' <param name="VarName">The name of the variable to read, e.g. Output</param>
  ''' <param name="sDefault">The default value to return if the variable is not present in the ini file</param>
  ''' <returns>The value of the variable if present, else default</returns>
  Public Function GetStringFromINI(ByVal INIFile As String, ByVal SectionHeader As String, _
                                              ByVal VarName As String, Optional ByVal sDefault As String = "") As String
    Dim obj As New selteraGeneric.INI
    Return obj.GetStringFromINI(INIFile, SectionHeader, VarName, sDefault)
  End Function

  ''' <summary>Get a double (real) number from an ini file, or the default value if not present</summary>
  Public Function GetDoubleFromINI(ByVal INIFile As String, ByVal SectionHeader As String, _
                                                   ByVal VarName As String, _
                                                   Optional ByVal fDefault As Double = 0) As Double
    Dim obj As New selteraGeneric.INI
    Return obj.GetDoubleFromINI(INIFile, SectionHeader, VarName, fDefault)
  End Function

  Public Function GetIntegerFromINI(ByVal INIFile As String, ByVal SectionHeader As String, _
                                                       ByVal VarName As String, Optional ByVal nDefault As Integer = 0) As Integer
    Dim obj As New selteraGeneric.INI
    Return obj.GetLongFromINI(INIFile, SectionHeader, VarName, nDefault)
  End Function

  Public Function PutIntegerToINI(ByVal INIFile As String, ByVal SectionHeader As String, _
                                               ByVal VarName As String, ByVal Value As Integer) _
                                               As Boolean
    Dim obj As New selteraGeneric.INI
    Return obj.PutLongToINI(INIFile, SectionHeader, VarName, Value)
  End Function

  Public Function PutStringToINI(ByVal INIFile As String, ByVal SectionHeader As String, _
                                               ByVal VarName As String, ByVal Value As String) _
                                               As Boolean
    Dim obj As New selteraGeneric.INI
    Return obj.PutStringToINI(INIFile, SectionHeader, VarName, Value)
  End Function

  Public Function ReadWriteINIBoolean(ByVal SectionHeader As String, ByVal VarName As String, _
                                      Optional ByVal bDefault As Boolean = False, _
                                      Optional ByVal INIFile As String = "") _
                                      As Boolean
    ' An empty INIFile means the application INI file, which must already be set or AppINIFile
    ' throws.
    If INIFile = "" Then INIFile = AppINIFile()
    Dim obj As New selteraGeneric.INI
    Return obj.ReadWriteINIBoolean(SectionHeader, VarName, bDefault, INIFile)
  End Function

  ''' <summary>Read in, or write if not already present, the value of a string.</summary>
  Public Function ReadWriteINIString(ByVal SectionHeader As String, ByVal VarName As String, _
                                     Optional ByVal sDefault As String = "", _
                                     Optional ByVal INIFile As String = "") _
                                     As String
    If INIFile = "" Then INIFile = AppINIFile()
    Dim obj As New selteraGeneric.INI
    Return obj.ReadWriteINIString(SectionHeader, VarName, sDefault, INIFile)
  End Function

  Public Function ReadWriteINIDouble(ByVal SectionHeader As String, ByVal VarName As String, _
                                     Optional ByVal dDefault As Double = 0.0, _
                                     Optional ByVal INIFile As String = "") _
                                     As Double
    If INIFile = "" Then INIFile = AppINIFile()
    Dim obj As New selteraGeneric.INI
    Return obj.ReadWriteINIDouble(SectionHeader, VarName, dDefault, INIFile)
  End Function

  Public Function ReadWriteINIInteger(ByVal SectionHeader As String, ByVal VarName As String, _
                                      Optional ByVal nDefault As Integer = 0, _
                                      Optional ByVal INIFile As String = "") _
                                      As Integer

    'Search INI file for variable, return default if not there
    If INIFile = "" Then INIFile = AppINIFile()
    Dim obj As New selteraGeneric.INI
    Return obj.ReadWriteINILong(SectionHeader, VarName, nDefault, INIFile)

  End Function

#End Region

#Region "More String Functions"

  ''' <summary>Return a shortened form of a path</summary>
  ''' <param name="sPath">A string containing a path that can include UNC backslashes</param>
  ''' <param name="nMaxTotalLength">Returned path construction will stop before this length is exceeded</param>
  Public Function LongDirFix(ByVal sPath As String, ByVal nMaxTotalLength As Short) As String
    Dim obj As New selteraGeneric.StringUtilities
    Return obj.LongDirFix(sPath, nMaxTotalLength)
  End Function

  ''' <summary>Copy of the JA function, available to Macros and other Generic function users</summary>
  Public Function ExpandString(ByVal sTemplate As String, ByVal sParam As String) As String
    Dim obj As New selteraGeneric.StringUtilities
    Return obj.ExpandString(sTemplate, sParam)
  End Function

#End Region

#Region "Error Handling"

  Public Sub InternalError(ByVal sMessage As String)
    Trace.WriteLine("InternalError: " & sMessage)
    ' The message is traced first so it reaches the log even if a caller catches the exception.
    Throw New Exception(sMessage)
  End Sub

#End Region

#Region "Low Level String Conversion for spectral output"

  Public Function TrimStr(ByVal d As Double) As String
    ' Str always uses "." and puts a space before non-negative numbers, which Trim removes. For
    ' example, 1.5 gives "1.5".
    TrimStr = Trim((Str(d)))
  End Function

  ''' <summary>
  ''' Convert a number to a string in scientific notation with 15 decimal places, the same in every locale
  ''' </summary>
  Public Function FormatDoubleForWriting(ByVal d As Double) As String
    ' Fixes invalid text when harvesting results for use in
    ' calculations or charts in programs like EXCEL.
    Return d.ToString("E15", Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>Convert an integer to string format, the same in every locale</summary>
  ''' <remarks>Locale insensitive, used by spectral file writing.</remarks>
  Public Function FormatLongForWriting(ByVal l As Long) As String
    ' "D" with InvariantCulture gives plain digits, a leading "-" for negatives and no group
    ' separators.
    Return l.ToString("D", Globalization.CultureInfo.InvariantCulture)
  End Function
#End Region

#Region "Forms and Controls"

#Region "Control and UI Functions"

  ''' <summary>Set the focus to a control, returning False if an error is encountered</summary>
  ''' <param name="ctr">Control to focus to</param>
  ''' <param name="bOk">Set to True if it worked, False if not</param>
  Public Sub SafeSetFocus(ByVal ctr As Windows.Forms.Control, Optional ByRef bOk As Boolean = Nothing)
    On Error GoTo SetFocusError

    ' Focus returns False when the control cannot take focus, and an exception also gives False.
    bOk = ctr.Focus

    On Error GoTo 0
    Exit Sub

SetFocusError:
    On Error GoTo 0
    bOk = False

  End Sub

#End Region

#Region "File and Folder Dialogs"

  ''' <summary>Bring up a folder browse dialog to allow a directory to be selected</summary>
  ''' <param name="sPath">Receives the directory selected</param>
  ''' <param name="bValidPath">True if OK is pressed, False if cancel is pressed</param>
  ''' <param name="sDefaultPath">Default path, if known (could be a filename, not a folder) or ""</param>
  Public Sub BrowseForFolderDialog(ByRef sPath As String, ByRef bValidPath As Boolean, _
                                   ByVal sDefaultPath As String)

    Using fbdlg As New Windows.Forms.FolderBrowserDialog()

      If sDefaultPath <> "" Then
        ' A folder path without a trailing backslash is treated as a file name. "C:\Data\Run1"
        ' starts the dialog in "C:\Data", while "C:\Data\Run1\" starts it in "C:\Data\Run1".
        fbdlg.SelectedPath = SafeGetDirectoryName(sDefaultPath)
      End If

      bValidPath = (fbdlg.ShowDialog() = Windows.Forms.DialogResult.OK)

      If bValidPath Then
        sPath = PathWithBackslash(fbdlg.SelectedPath)
      Else
        ' On cancel the path is Nothing, not "".
        sPath = Nothing
      End If

    End Using

  End Sub

  ''' <summary>Return the directory part of a string with a path in it without falling over, return "" if it can't</summary>
  ''' <param name="sPath">String containing a file path to extract the directory from, or containing data which isn't a file path at all</param>
  Public Function SafeGetDirectoryName(ByVal sPath As String) As String
    Dim sFolder As String = ""

    Try
      ' GetDirectoryName returns Nothing for a root path such as "C:\" or for Nothing, so callers
      ' can receive Nothing as well as "". The ArgumentException catch covers empty text and
      ' invalid path characters.
      sFolder = IO.Path.GetDirectoryName(sPath)
    Catch ex As ArgumentException
      sFolder = ""
    Catch ex As IO.PathTooLongException
      sFolder = ""
    End Try

    Return sFolder
  End Function

  Public Function SafeGetExtension(ByVal sPath As String) As String
    Dim sExt As String = ""

    Try
      sExt = IO.Path.GetExtension(sPath)
    Catch ex As ArgumentException
      sExt = ""
    End Try

    Return sExt
  End Function

  Public Function SafeGetFileName(ByVal sPath As String) As String
    Dim sName As String = ""

    Try
      sName = IO.Path.GetFileName(sPath)
    Catch ex As ArgumentException
      sName = ""
    End Try

    Return sName
  End Function

  ''' <summary>Bring up a file open dialog to allow a data file to be opened</summary>
  ''' <param name="sPath">Receives the file to be opened</param>
  ''' <param name="bValidPath">True if OK is pressed, False if cancel is pressed</param>
  ''' <param name="sFilter">Allows specifying of file type, into which the default "All files(*.*)|*.*" string is not automatically inserted</param>
  ''' <param name="sDefaultPath">Default path, if known or "".</param>
  Public Sub OpenDialog(ByRef sPath As String, ByRef bValidPath As Boolean, _
                        ByVal sFilter As String, _
                        ByVal sDefaultPath As String)

    Using opdlg As New Windows.Forms.OpenFileDialog()

      If sDefaultPath <> "" Then
        opdlg.InitialDirectory = SafeGetDirectoryName(sDefaultPath)
        opdlg.FileName = SafeGetFileName(sDefaultPath)
      End If

      opdlg.Filter = sFilter
      ' RestoreDirectory puts the process current directory back after the dialog closes, so where
      ' the user browsed does not affect relative paths elsewhere.
      opdlg.RestoreDirectory = True

      opdlg.CheckFileExists = True
      opdlg.AutoUpgradeEnabled = True

      opdlg.ShowReadOnly = False

      Try

        ' An InvalidOperationException on the first show is treated as caused by the preset folder
        ' or file name. The dialog is shown once more without them, and a second failure
        ' propagates.
        bValidPath = (opdlg.ShowDialog() = Windows.Forms.DialogResult.OK)

      Catch ex As InvalidOperationException
        Trace.WriteLine("Generic.OpenDialog. InvalidOperationException " + ex.ToString)
        Trace.WriteLine("Clearing InitialDirectory and FileName and retrying...")
        opdlg.InitialDirectory = ""
        opdlg.FileName = ""
        bValidPath = (opdlg.ShowDialog() = Windows.Forms.DialogResult.OK)
      End Try


      If bValidPath Then
        sPath = opdlg.FileName
      Else
        sPath = Nothing
      End If

    End Using

  End Sub

  ''' <summary>
  ''' Bring up a File-Save dialog to allow a file to be saved.
  ''' </summary>
  ''' <param name="path">Receives the file path, or Nothing. If set on entry, its folder and file name are used as the defaults.</param>
  ''' <param name="initialDir">Initial folder, used if path is ""</param>
  ''' <param name="filter">Allows specifying of file type, into which the default "All files(*.*)|*.*" string is not automatically inserted</param>
  ''' <param name="caption">Field providing for the form caption</param>
  ''' <param name="initialFilename">Initial file name, used if path is ""</param>
  ''' <param name="defaultExt">Extension added automatically if the user doesn't give one</param>
  ''' <param name="validPath">True if OK is pressed, False if cancelled.</param>
  ''' <param name="MaxLength">Not used</param>
  Public Sub SaveAsDialog(ByRef path As String, _
                          ByRef validPath As Boolean, _
                          ByVal initialDir As String, _
                          ByVal filter As String, _
                          caption As String, _
                          initialFilename As String, _
                          defaultExt As String, _
                          MaxLength As Integer)

    Using savedlg As New Windows.Forms.SaveFileDialog()

      ' A non-empty path takes precedence over initialDir and initialFilename.
      If path <> "" Then
        savedlg.InitialDirectory = SafeGetDirectoryName(path)
        savedlg.FileName = SafeGetFileName(path)
      Else
        savedlg.InitialDirectory = initialDir
        savedlg.FileName = initialFilename
      End If

      savedlg.Filter = filter
      savedlg.DefaultExt = defaultExt
      savedlg.Title = caption

      savedlg.RestoreDirectory = True
      savedlg.OverwritePrompt = True
      savedlg.AutoUpgradeEnabled = True
      ' With AddExtension, defaultExt is appended when the typed name has no extension.
      ' OverwritePrompt asks before an existing file is replaced.
      savedlg.AddExtension = True
      savedlg.ValidateNames = True

      validPath = (savedlg.ShowDialog() = Windows.Forms.DialogResult.OK)


      If validPath Then
        path = savedlg.FileName
      Else
        path = Nothing
      End If

    End Using

  End Sub

#End Region

#End Region

#Region "Assembly/Application Information"

  ''' <summary>Return the copyright string from AssemblyInfo.vb</summary>
  Public Function GetAssemblyCopyright(Optional ByVal asm As Reflection.Assembly = Nothing) As String
    If asm Is Nothing Then
      ' GetExecutingAssembly is the assembly containing this module, not the caller's. Pass asm to
      ' describe a different assembly.
      asm = Reflection.Assembly.GetExecutingAssembly()
    End If
    For Each ob As Object In asm.GetCustomAttributes(False)
      Dim cop As Reflection.AssemblyCopyrightAttribute = TryCast(ob, Reflection.AssemblyCopyrightAttribute)
      If cop IsNot Nothing Then Return cop.Copyright
    Next
    Return ""
  End Function

  Public Function GetAssemblyNameString(Optional ByVal asm As Reflection.Assembly = Nothing) As String
    If asm Is Nothing Then
      asm = Reflection.Assembly.GetExecutingAssembly()
    End If
    Return asm.GetName.Name
  End Function

  Public Function GetAssemblyVersionString(Optional ByVal asm As Reflection.Assembly = Nothing) As String
    If asm Is Nothing Then
      asm = Reflection.Assembly.GetExecutingAssembly()
    End If
    Return asm.GetName.Version.ToString
  End Function

#End Region

#Region "Serialised XML Save and Load from an XML File"

  ''' <summary>Serialise a serialisable object to an XML file</summary>
  ''' <typeparam name="T">The type of obj</typeparam>
  ''' <param name="filepath">Path to XML file to be created</param>
  ''' <param name="obj">Object to be serialised and written out</param>
  Public Sub SerializeToXMLFile(Of T)(ByVal filepath As String, ByVal obj As T)
    ' The serializer is built from the runtime type, not T, so a derived instance is written as
    ' that type and must be read back with the same concrete type. A Nothing obj throws here.
    Dim formatter As New Xml.Serialization.XmlSerializer(obj.GetType)
    ' False means any existing file is overwritten.
    Using streamWriter As New StreamWriter(filepath, False, System.Text.Encoding.UTF8)
      formatter.Serialize(streamWriter, obj)
    End Using
  End Sub

  ''' <summary>Deserialise and read back in an XML file and recover the object which was serialised</summary>
  ''' <typeparam name="T">The type of object being serialised and deserialised, must match the caller's variable</typeparam>
  ''' <param name="filepath">Path to XML file to be deserialised</param>
  ''' <returns>Object read in from XML file, of type requested (and therefore caller's)</returns>
  Public Function DeserializeFromXMLFile(Of T)(ByVal filepath As String) As T
    Dim formatter As New Xml.Serialization.XmlSerializer(GetType(T))
    Using str As New FileStream(filepath, FileMode.Open, FileAccess.Read)
      Return CType(formatter.Deserialize(str), T)
    End Using
  End Function

#End Region

#Region "Combobox layout"

  ''' <summary>When dropping down a combobox, set its dropdown width to its widest item.
  ''' Sets the DropDownWidth property of cbo. Does NOT attach to the OnDropDown event itself. Caller responsibility to do that.
  ''' If an exception occurs the dropdown width is set to twice the combobox width.</summary>
  Public Sub Combobox_OnDropDown_AutofitContents(ByVal cbo As ComboBox)

    'Resize the dropdown width of a combobox to match the width of its items

    Dim nWidth As Integer
    Dim nDesiredWidth As Integer
    Dim nVertScrollBarWidth As Integer
    Dim sText As String
    Dim oItem As Object

    Try
      nWidth = cbo.Width

      ' Add the width of any vertical scrollbar. 
      nVertScrollBarWidth = If(cbo.Items.Count > cbo.MaxDropDownItems, Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)

      'Text is measured with TextRenderer.MeasureText
      'See http://msdn.microsoft.com/en-us/library/system.windows.forms.textrenderer.aspx

      For Each oItem In cbo.Items
        If cbo.DisplayMember = "" Then
          sText = oItem.ToString
        Else
          ' DisplayMember is read by a late-bound property get. A missing property or a Nothing
          ' value throws and falls to the catch below.
          sText = CallByName(oItem, cbo.DisplayMember, CallType.Get).ToString
        End If
        nDesiredWidth = nVertScrollBarWidth + System.Windows.Forms.TextRenderer.MeasureText(sText, cbo.Font).Width
        ' Starting from cbo.Width means the dropdown is never narrower than the combobox.
        nWidth = Math.Max(nWidth, nDesiredWidth)
      Next

      cbo.DropDownWidth = nWidth
    Catch ex As Exception
      System.Diagnostics.Trace.TraceWarning("Exception in mcbo_DropDown event " + ex.ToString)
      cbo.DropDownWidth = cbo.Width * 2
    End Try


  End Sub

#End Region

#Region "Surfer and Excel"

  ''' <summary>Return True if Surfer is installed. Use ini file for speed. If no entry then test Surfer directly and add ini file entry</summary>
  ''' <returns>True if surfer is installed</returns>
  Public Function bSurferInstalled() As Boolean
    Dim sINIFile As String
    Dim bSurferFound As Boolean

    sINIFile = AppINIFile()

    ' See if Surfer ini entry exists that records Surfer being installed
    bSurferFound = GetBooleanFromINI(sINIFile, msINI_SURFER_SECTION, msINI_SURFER_INSTALLED, False)

    ' A stored True is used without probing. A stored False and a missing key read the same, so
    ' both trigger a probe, which runs at most once per process. The result is written back on
    ' every call.
    If bSurferFound Then
      'The ini file records Surfer as installed
    Else
      'No Surfer entry in ini file so we need to probe the system for surfer
      bSurferFound = bTestIfSurferInstalled()
    End If

    'Having now found out the Surfer installed status, record it for future reference
    PutBooleanToINI(sINIFile, msINI_SURFER_SECTION, msINI_SURFER_INSTALLED, bSurferFound)

    Return bSurferFound

  End Function

  ''' <summary>Determine if Surfer is installed. This value is only calculated once, later calls return the saved value.</summary>
  Private Function bTestIfSurferInstalled() As Boolean

    'This code works, but takes over a second to run.

    Static mbSurferOpened As Boolean
    ' Static locals keep their values for the life of the process, so the slow COM probe runs only
    ' on the first call and later calls return the saved result.
    Static mbSurferOpenedOnce As Boolean
    Dim oSurfer As Object
    Dim nSW As New Stopwatch
    Dim nTime As Single

    nSW.Start()

    'Refuse to set mbSurferOpened more than once.
    If Not mbSurferOpenedOnce Then

      ' Resume Next turns a CreateObject failure into a value in Err instead of an exception. An
      ' error from Quit is swallowed too and leaves the result True.
      On Error Resume Next
      Trace.WriteLine("bTestIfSurferInstalled: about to try to CreateObject(""Surfer.Application"")")

      oSurfer = CreateObject("Surfer.Application")
      If Err.Number <> 0 Then
        Trace.WriteLine("bTestIfSurferInstalled: CreateObject() failed: " _
                        & TrimStr(Err.Number) & ", " & Err.Description)
        mbSurferOpened = False
      Else
        Trace.WriteLine("bTestIfSurferInstalled: CreateObject() succeeded")
        ' The probe starts a real Surfer instance, so it is told to quit straight away.
        CallByName(oSurfer, "Quit", CallType.Method)
        mbSurferOpened = True
      End If
      On Error GoTo 0

      oSurfer = Nothing
      ' This is set whether or not the probe succeeded, so a failed probe is not retried in this
      ' process.
      mbSurferOpenedOnce = True

    End If

    bTestIfSurferInstalled = mbSurferOpened

    nSW.Stop()
    nTime = nSW.ElapsedMilliseconds
    Trace.WriteLine("bTestIfSurferInstalled time delay (milliseconds): " & TrimStr(nTime))

  End Function

  ''' <summary>Return True if Excel is installed. Use ini file for speed. If no entry then test Excel directly and add ini file entry</summary>
  ''' <returns>True if Excel is installed, else False</returns>
  Public Function bExcelInstalled() As Boolean

    Dim sINIFile As String
    Dim bExcelFound As Boolean

    sINIFile = AppINIFile()

    bExcelFound = GetBooleanFromINI(sINIFile, msINI_EXCEL_SECTION, msINI_EXECL_INSTALLED, False)

    ' The same rules as bSurferInstalled apply: only a stored True skips the probe.
    If bExcelFound Then
      'The ini file records Excel as installed
    Else
      'No Excel entry in ini file so we need to probe the system for Excel
      bExcelFound = bTestIfExcelInstalled()

    End If

    'Having now found out the Excel installed status, record it for future reference
    PutBooleanToINI(sINIFile, msINI_EXCEL_SECTION, msINI_EXECL_INSTALLED, bExcelFound)

    bExcelInstalled = bExcelFound

  End Function

  ''' <summary>Determine if Excel is installed. This value is only calculated once, later calls return the saved value.</summary>
  Private Function bTestIfExcelInstalled() As Boolean

    Static mbExcelFound As Boolean
    Static mbExcelFoundOnce As Boolean
    Dim oExcel As Object
    Dim nSW As New Stopwatch
    Dim nTime As Single

    nSW.Start()

    'Refuse to set mbExcelFound more than once.
    If Not mbExcelFoundOnce Then

      On Error Resume Next
      oExcel = CreateObject("Excel.Application")
      If Err.Number <> 0 Then
        mbExcelFound = False
      Else
        mbExcelFound = True
        ' Quit runs after the result is set, so an error from it cannot change the result.
        CallByName(oExcel, "Quit", CallType.Method)
      End If

      oExcel = Nothing
      mbExcelFoundOnce = True

    End If

    bTestIfExcelInstalled = mbExcelFound

    nSW.Stop()
    nTime = nSW.ElapsedMilliseconds

    Trace.WriteLine("bTestIfExcelInstalled time delay (milliseconds): " & TrimStr(nTime))

  End Function

  ''' <summary>Open a delimited file in Excel</summary>
  Public Sub OpenInExcel(ByVal File As String, _
                         Optional ByVal FieldDelimiter As String = ",", _
                         Optional ByVal USFormat As Boolean = True, _
                         Optional ByVal SuppressWarning As Boolean = False, _
                         Optional ByVal UseINIFile As Boolean = True, _
                         Optional ByVal WindowState As VBRUN.FormWindowStateConstants = VBRUN.FormWindowStateConstants.vbNormal)
    Dim obj As New selteraGeneric.SystemUtilities
    obj.OpenInExcel(File, FieldDelimiter, USFormat, SuppressWarning, UseINIFile, WindowState)
  End Sub
#End Region

End Module 'Generic
