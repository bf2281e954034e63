' Collects application-wide helpers in one module: process name and folder, the main INI file
' location with typed INI read and write wrappers, culture-aware number parsing and range checks
' on user entries, file and folder dialogs, XML serialization, and probes for optional COM
' applications. InitialiseAppProperties fills msAppPath and msAppExeName. SetAppINIFile must run
' before AppINIFile, the ReadWriteINI* wrappers called without a file, or the install probes,
' because all of these throw until a path is stored. Many members create a fresh selteraGeneric
' helper object per call and forward to it. Module fields cache the decimal delimiter and the COM
' probe results so each is worked out once per process.
Option Strict On
Option Explicit On

Imports selteraGeneric
Imports System.Xml.Serialization
Imports System.Globalization
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel
Imports VBRUN
Imports System.Reflection
Imports System.Diagnostics


Public Module Generic

    ''' <summary>
    ''' Process-wide settings. msAppPath and msAppExeName are written only by
    ''' InitialiseAppProperties, and msAppINIFile only by SetAppINIFile; until then they hold
    ''' Nothing, which VB string comparison treats as equal to "".
    ''' </summary>
    Private msAppPath As String
    Private msAppExeName As String
    Private msAppINIFile As String

    ''' <summary>
    ''' Command value passed to GetWindow to ask for the enabled popup owned by a window.
    ''' </summary>
    Private Const GW_ENABLEDPOPUP As Long = 6
    ''' <summary>
    ''' Section and key names under which the install probes store their results in the application
    ''' INI file.
    ''' </summary>
    Private Const msINI_EXCEL_SECTION As String = "Excel"
    Private Const msINI_EXECL_INSTALLED As String = "Installed"
    Private Const msINI_SURFER_SECTION As String = "Surfer"
    Private Const msINI_SURFER_INSTALLED As String = "Installed"

    ''' <summary>
    ''' Tells ManualRangeCheck whether an in-range value must also parse as a whole Int32
    ''' (OnlyIntegers) or may be any real number.
    ''' </summary>
    Public Enum NumberTypeEnum
        OnlyIntegers = 0
        IntegersAndReals = 1
    End Enum

    ''' <summary>
    ''' Win32 GetWindow from user32; it returns IntPtr.Zero when nothing matches the command.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Function GetWindow(hWnd As IntPtr, uCmd As Integer) _
        As IntPtr
    End Function

    ''' <summary>
    ''' Walks down through nested ContainerControls (a form, a UserControl, and so on) by following
    ''' ActiveControl until it reaches a non-container, which is the control that actually holds
    ''' focus.
    ''' </summary>
    Public Function FindFocussedControl(ByVal ctr As Control) As Control

        ' A non-container argument makes this Nothing, so the loop is skipped and the argument is
        ' returned unchanged.
        Dim container As ContainerControl
        container = TryCast(ctr, ContainerControl)

        While (container IsNot Nothing)
            ' If a container has no active control this becomes Nothing, the loop ends, and
            ' Nothing is returned.
            ctr = container.ActiveControl
            container = TryCast(ctr, ContainerControl)
        End While

        Return ctr
    End Function

    ' Added in QuadUI 3.6.2
    Public Function IsAPopupWindowOpen() As Boolean

        ' This function checks all known Forms against the list of active popups. If any popup
        ' is not in the list of known Forms it is assumed to be unknown and to be a modal dialog
        ' matching to a different thread. In this case we do nothing, since if the main thread is
        ' trying to close and a popup thread is open (and will stay open) the main window will
        ' appear to hang.

        Dim FormHandlesList As New List(Of IntPtr)
        ' All handles are gathered before the second loop, so a popup owned by one form is still
        ' recognised when it is another form listed later.
        Dim hWndPopup As IntPtr
        For Each frm As Form In Application.OpenForms
            FormHandlesList.Add(frm.Handle)
        Next

        For Each frm As Form In Application.OpenForms
            Try
                ' With GW_ENABLEDPOPUP, GetWindow returns the owned enabled popup, or the window's
                ' own handle when there is none. That is why the test below also excludes
                ' frm.Handle.
                hWndPopup = GetWindow(frm.Handle, GW_ENABLEDPOPUP)
            Catch ex As TypeLoadException
                ' Without user32 (under Mono) no popup of another thread can be seen.
                Return False
            End Try
            ' A popup counts only if it is not one of this application's own open forms. Example:
            ' a message box shown over the main form has a handle absent from FormHandlesList, so
            ' the result is True.
            If hWndPopup <> IntPtr.Zero And hWndPopup <> frm.Handle And FormHandlesList.Contains(hWndPopup) = False Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Swaps the tab order positions of two controls through a temporary variable so each takes the
    ''' other's TabIndex.
    ''' </summary>
    Public Sub SwapTabIndexValues(ByVal ctrOne As Control, ByVal ctrTwo As Control)
        Dim nTemp As Integer = ctrOne.TabIndex
        ctrOne.TabIndex = ctrTwo.TabIndex
        ctrTwo.TabIndex = nTemp
    End Sub


    '  Fix for UQuad error five at odd point in
    '  an experiment. Didn't come up with QUAD3.

    Public Function StrictCDbl(ByVal sValue As String) As Double

        'N.B. Don't use LocalIsDP() to test for decimal point (could change from overridden local)
        'use StrictCDbl() allowing "." or "," in INI or data files

        StrictCDbl = Double.Parse(sValue, Globalization.NumberStyles.Float)

    End Function

    ''' <summary>
    ''' Integer.Parse uses the default Integer style and the current culture, so "3.0" or "1e2"
    ''' raises FormatException, a value beyond Int32 raises OverflowException, and nothing is
    ''' rounded.
    ''' </summary>
    Public Function StrictCInt(ByVal sValue As String) As Integer

        'N.B. Don't test like "If sValue <> Mid(CStr(CInt(sValue) / 10), 1, 1) Then", it
        'fails on the Turkish PC where CStr(3/10) = ",3"; UQuad error 5...
        'CInt(sValue) fails on rounding sValue <0.5 to 1, gives "System.InvalidCastException"

        StrictCInt = Integer.Parse(sValue)

    End Function

    ''' <summary>
    ''' Returns "" when sUserValue is acceptable; otherwise it returns a translated message built
    ''' from string resources, ready to show to the user. dMin and dMax are inclusive bounds.
    ''' </summary>
    Public Function ManualRangeCheck(ByVal sUserValue As String, ByVal dMin As Double, ByVal dMax As Double, ByVal bTrapEmpty As Boolean, ByVal nNumberType As NumberTypeEnum) As String

        ManualRangeCheck = ""
        ' A lone decimal delimiter, "-" or "-" plus the delimiter is what a user has typed
        ' part-way through a number, so these count as an empty entry.
        If sUserValue = DPDelimiter() Or sUserValue = "-" Or sUserValue = "-" & DPDelimiter() Then
            sUserValue = ""
        End If
        ' Empty input is an error only when bTrapEmpty is set; otherwise the function returns "".
        If sUserValue = "" Then
            If bTrapEmpty Then

                ManualRangeCheck = gRM().ExpandTranslation(1117, New Object() {dMin, dMax})

                Exit Function
            End If
        Else
            ' From here, any runtime error, such as Double.Parse rejecting text that IsNumeric
            ' accepted, jumps to label 1000 and produces the format message.
            On Error GoTo 1000
            If Not IsNumeric(sUserValue) Then GoTo 1000
            Dim dValue As Double = StrictCDbl(sUserValue)
            ' For input with an exponent that parses to zero, such as "0e5", the text echoed in
            ' range messages is replaced by the formatted zero.
            Dim nExp As Integer = InStr(1, sUserValue, "e", vbTextCompare) ' sort for e<=0 Excel 2007 does not treat as value
            If nExp > 0 Then
                If dValue = 0 Then
                    sUserValue = Format$(0.0, "0.0E0")
                End If
            End If
            ' Bounds are checked before the integer test, so an out-of-range value reports the
            ' bound it broke even when it is also non-integral.
            If dValue < dMin Then
                ManualRangeCheck = gRM().ExpandTranslation(1118, New Object() {sUserValue, dMin})
            ElseIf dValue > dMax Then
                ManualRangeCheck = gRM().ExpandTranslation(1119, New Object() {sUserValue, dMax})
            Else
                Dim nTemp As Integer
                If nNumberType = NumberTypeEnum.OnlyIntegers Then
                    ' Int32.TryParse with default style rejects "5.0" and "1e1", so with
                    ' OnlyIntegers these give message 10600 even though they lie in range.
                    If Not Int32.TryParse(sUserValue, nTemp) Then
                        ManualRangeCheck = gRM().ExpandTranslation(10600, New Object() {sUserValue})
                    End If
                End If
            End If
        End If
        Exit Function
1000:
        Dim nE As Integer

        ' The else branch guarantees a non-empty string, so the equal-length test is true only
        ' when "e" is the last character, as in "3e"; that case gets resource 1120, and all other
        ' bad input gets 1121.
        nE = InStr(1, sUserValue, "e", vbTextCompare)  ' sort for e<=0 error reported by Belgian user
        If Len(sUserValue) = nE Then
            ManualRangeCheck = gRM().LoadResString(1120)
        Else
            ManualRangeCheck = gRM().LoadResString(1121)
        End If
        ' The final text puts resource 1122, filled with the entered value, above the specific
        ' reason, separated by a blank line.
        ManualRangeCheck = gRM().ExpandTranslation(1122, New Object() {sUserValue}) & vbNewLine & vbNewLine & ManualRangeCheck
    End Function


    ''' <summary>
    ''' Splits a control Tag of the form "min/max/helpline" into its parts through the ByRef
    ''' arguments. Example: "0/100/Enter a value" gives min "0", max "100" and helpline "Enter a
    ''' value".
    ''' </summary>
    Public Sub ParseTag(ByVal objTag As Object, ByRef min As String, ByRef max As String, ByRef helpline As String)
        Dim sParse As String
        Dim nInd1, nInd2 As Integer

        ' Non-string tags, including Nothing, clear all three outputs.
        If TypeOf (objTag) IsNot String Then
            helpline = ""
            min = ""
            max = ""
            Exit Sub
        End If

        sParse = TryCast(objTag, String)


        If sParse = "" Then
            min = ""
            max = ""
            helpline = ""
            Exit Sub
        End If

        nInd1 = InStr(1, sParse, "/")
        ' With no slash the whole tag is the help line, and min and max keep whatever values the
        ' caller passed in.
        If nInd1 = 0 Then
            helpline = sParse ' button with no dialog
            Exit Sub
        End If
        nInd2 = InStr(nInd1 + 1, sParse, "/")
        ' With only one slash, as in "1/10", nInd2 is placed just past the end so max takes the
        ' rest ("10"), and helpline keeps the caller's value.
        If nInd2 = 0 Then nInd2 = Len(sParse) + 1 Else helpline = Mid$(sParse, nInd2 + 1, 65535)
        min = Left$(sParse, nInd1 - 1)

        max = Mid$(sParse, nInd1 + 1, nInd2 - nInd1 - 1)

        ' Both bounds are reformatted for display, so very small or very large numbers appear in
        ' exponent form.
        min = sFormatNumberForHelpline(min)
        max = sFormatNumberForHelpline(max)
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture, but the plain branch formats with CStr under the current
    ''' culture, so on a comma-decimal culture "6.1" is shown as "6,1".
    ''' </summary>
    Private Function sFormatNumberForHelpline(sIn As String) As String

        '3DInputOutput.frm accepts 6.1 as a Reynolds number
        'it shows in the help line as 6.1
        'however it shows 6.1E-09 as 0.0000000061

        Dim dIn As Double
        ' Text that is not a number, such as an empty bound, is returned unchanged.
        If Not Double.TryParse(sIn, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, dIn) Then
            sFormatNumberForHelpline = sIn
        ElseIf (dIn > 0 And dIn < 0.0001) _
            Or (dIn < 0 And dIn > -0.0001) _
            Or (dIn > 1.0E+06 Or dIn < -1.0E+06) Then
            ' Non-zero magnitudes below 0.0001 or above 1,000,000 use exponent form. Exactly
            ' 1000000 falls to CStr, while 0.00005 and 2000000 take this branch.
            sFormatNumberForHelpline = Format(dIn, "#.####e+00")
        Else
            sFormatNumberForHelpline = CStr(dIn)
        End If

    End Function

    Public Function PathWithBackslash(ByVal sPath As String) As String
        Return (New selteraGeneric.StringUtilities).PathWithBackslash(sPath)
    End Function

    ' Get rid of any quotes from strings of directory/file paths (this will also remove quotes
    ' from filenames, but filenames really shouldn't contain quote characters, since this might
    ' be hard to parse).
    ' If the quotes aren't consistently used at the start and end of the string they won't be removed.
    Public Function RemoveQuotesFromPath(ByVal sInput As String) As String

        ' Trims surrounding whitespace and removes one pair of outer quotes plus the whitespace
        ' inside them. Example: '  " C:\a b "  ' gives 'C:\a b'.
        Dim sPath As String
        Dim sOutput As String
        Dim sQuoteChar As String = """"

        sPath = Trim(sInput)

        ' The length test keeps a lone quote character unchanged, while a bare pair of quotes
        ' becomes "".
        If Len(sPath) >= 2 And Left(sPath, 1) = sQuoteChar And Right(sPath, 1) = sQuoteChar Then
            sPath = Mid(sPath, 2, Len(sPath) - 2)
            sOutput = Trim(sPath)
            Return sOutput
        End If

        Return sPath

    End Function

    ''' <summary>
    ''' Returns the trimmed path wrapped in exactly one pair of double quotes, or "" when the input
    ''' is blank.
    ''' </summary>
    Public Function AddQuotesToPath(ByVal sInput As String) As String

        ' Get rid of leading and trailing whitespaces
        Dim sPath As String = Trim(sInput)
        Dim sQuoteChar As String = """"

        ' Nothing left
        If Len(sPath) = 0 Then
            Return ""
        End If

        Dim bOK As Boolean
        ' Strips quote pairs repeatedly until the length stops changing, so '""x""' first becomes
        ' '"x"', then 'x', and the loop ends. Each pass that does not end the loop shortens the
        ' string, so the loop always finishes.
        Do While Not bOK
            Dim sOutputCopy As String = RemoveQuotesFromPath(sPath)
            bOK = (Len(sPath) = Len(sOutputCopy))
            sPath = sOutputCopy
        Loop

        ' A path that was only quotes comes out of the loop as "" and is returned as '""'.
        Dim sOutput As String = sQuoteChar & sPath & sQuoteChar

        Return sOutput

    End Function

    ''' <summary>
    ''' The Path.GetFileNameWithoutExtension call removes only the last extension, so
    ''' "App.vshost.exe" gives "App.vshost". The case-insensitive suffix check then reduces it to
    ''' "App".
    ''' </summary>
    Public Function sAppExeName(Optional bRemoveVSHOSTWhenDebugging As Boolean = True) As String

        ' Get name of the running program (excluding the extension), which under Mono is not the
        ' process's main module (the runtime) but the first command-line argument
        Dim sName As String = Environment.GetCommandLineArgs()(0)
        sName = Path.GetFileNameWithoutExtension(sName)

        ' Remove any lingering .vshost extension, if present
        If bRemoveVSHOSTWhenDebugging _
            AndAlso (LCase(Right(sName, Len(".vshost"))) = ".vshost") Then
            sName = Left(sName, Len(sName) - Len(".vshost"))
        End If

        Return sName

    End Function

    ''' <summary>
    ''' Records the application folder and executable name in the module fields and passes the same
    ''' values to selteraGeneric.INI. It does not set the INI file path; that is done by
    ''' SetAppINIFile.
    ''' </summary>
    Public Sub InitialiseAppProperties(Optional ByVal sAppPath As String = "", _
                                       Optional ByVal sExeName As String = "")

        Dim objINI As selteraGeneric.INI = New selteraGeneric.INI
        If sAppPath = "" Then
            ' GetCallingAssembly is the assembly of the method that called this one, so the
            ' default folder depends on the caller. CodeBase is a file URI, so it is unescaped
            ' (for example %20 back to a space) before the file name is dropped and a backslash
            ' added.
            Dim path As String = System.Reflection.Assembly.GetCallingAssembly.CodeBase
            'Here you instance an Uri for CodeBase 
            Dim appURI As UriBuilder = New UriBuilder(path)
            'You create a custom path of the CodeBase file like below 
            sAppPath = Generic.PathWithBackslash(System.IO.Path.GetDirectoryName( _
                                                 System.Uri.UnescapeDataString(appURI.Path)))
        End If
        If sExeName = "" Then sExeName = sAppExeName()
        Trace.WriteLine("InitialiseAppProperties: sAppPath=" & sAppPath & ", sExeName=" & sExeName)
        msAppPath = sAppPath
        msAppExeName = sExeName
        objINI.InitialiseAppProperties(sAppPath, sExeName)

    End Sub

    ''' <summary>
    ''' Adds a trailing backslash on every read, so callers can append file names directly.
    ''' </summary>
    Public Function AppPath() As String
        Return PathWithBackslash(msAppPath)
    End Function

    ''' <summary>
    ''' Throws until SetAppINIFile has stored a path; bAppINIFileKnown allows a check without the
    ''' exception.
    ''' </summary>
    Public Function AppINIFile() As String
        If msAppINIFile = "" Then
            Throw New Exception("AppINIFile called before SetMainINIFile has been called")
        End If
        Return msAppINIFile
    End Function

    Public Function bAppINIFileKnown() As Boolean
        Return msAppINIFile <> ""
    End Function

    ''' <summary>
    ''' Path.Combine returns sPathFromINI unchanged when it is rooted, so absolute paths in the INI
    ''' are kept and relative ones are resolved against the INI file's folder.
    ''' </summary>
    Public Function FixPathFromAppINI(ByVal sPathFromINI As String) As String
        'Combines Path.GetDirectoryName(Generic.AppINIFile) with sPathFromINI
        Return System.IO.Path.Combine(Trim(System.IO.Path.GetDirectoryName(Generic.AppINIFile)), Trim(sPathFromINI))
    End Function

    ''' <summary>
    ''' The first non-blank path is stored. Later calls replace it only in the API and DLL subscreen
    ''' QUAD modes; in other modes a different path (compared case-insensitively) throws and the
    ''' same path is ignored.
    ''' </summary>
    Public Sub SetAppINIFile(ByVal sINIFilePath As String)
        If sINIFilePath = "" Then
            Throw New Exception("INI file path cannot be blank")
        End If
        If msAppINIFile = "" Then
            Trace.WriteLine("SetMainINIFile: setting INI path to '" & sINIFilePath & "'")
            msAppINIFile = sINIFilePath
        Else
            If QUAD.gnQuadMode = QUAD.QuadModeEnum.gnAPI_MODE Or QUAD.gnQuadMode = QUAD.QuadModeEnum.gnDLLSUBSCREEN_MODE Then
                Trace.WriteLine("SetMainINIFile: setting INI path to new setting '" & sINIFilePath & "'")
                msAppINIFile = sINIFilePath
            ElseIf UCase(msAppINIFile) <> UCase(sINIFilePath) Then
                Throw New Exception("INI file path must only be set once. sINIFilePath=" & sINIFilePath & ",msAppINIPath=" & msAppINIFile)
            Else
                Trace.WriteLine("SetMainINIFile: repeated call with same INI path, no effect")
            End If
        End If
    End Sub

    Public Sub WindowActivateAndRestore(ByVal hWndToActivate As IntPtr)
        ' ToInt32 narrows the handle to 32 bits; in a 64-bit process a handle value outside the
        ' Int32 range raises OverflowException.
        WindowActivateAndRestore(hWndToActivate.ToInt32)
    End Sub

    Public Sub WindowActivateAndRestore(ByVal hWndToActivate As Integer)
        Call (New selteraGeneric.VisualUtilities).WindowActivateAndRestore(hWndToActivate)
    End Sub

    Public Sub RestoreWindow(ByVal hWndToActivate As IntPtr)
        RestoreWindow(hWndToActivate.ToInt32)
    End Sub

    Public Sub RestoreWindow(ByVal hWndToActivate As Integer)
        Call (New selteraGeneric.VisualUtilities).RestoreWindow(hWndToActivate)
    End Sub

    ''' <summary>
    ''' Cache for DPDelimiter, filled on its first call.
    ''' </summary>
    Private msDPDelimiter As String
    Private mbDPDelimiterFound As Boolean

    ''' <summary>
    ''' After the first call the delimiter is not looked up again, so a culture change later in the
    ''' process is not reflected.
    ''' </summary>
    Public Function DPDelimiter() As String
        'v large speed saving, called 1000's times in file read loops as Load cdoc, LocalIsDP() in 1.2.3 and IsTransDP() was rare
        If Not mbDPDelimiterFound Then
            msDPDelimiter = (New selteraGeneric.StringUtilities).DPDelimiter()
            mbDPDelimiterFound = True
        End If
        Return msDPDelimiter
    End Function

    ''' <summary>
    ''' Each INI wrapper below creates a new selteraGeneric.INI object for every call and passes its
    ''' arguments through unchanged.
    ''' </summary>
    Public Function GetBooleanFromINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal bDefault As Boolean = False) As Boolean
        Return (New selteraGeneric.INI).GetBooleanFromINI(INIFile, SectionHeader, VarName, bDefault)
    End Function

    Public Function PutBooleanToINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, ByVal bEntry As Boolean) As Boolean
        Return (New selteraGeneric.INI).PutBooleanToINI(INIFile, SectionHeader, VarName, bEntry)
    End Function

    Public Function GetStringFromINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal sDefault As String = "") As String
        Return (New selteraGeneric.INI).GetStringFromINI(INIFile, SectionHeader, VarName, sDefault)
    End Function

    Public Function GetDoubleFromINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal fDefault As Double = 0) As Double
        Return (New selteraGeneric.INI).GetDoubleFromINI(INIFile, SectionHeader, VarName, fDefault)
    End Function

    Public Function GetIntegerFromINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal nDefault As Integer = 0) As Integer
        Return (New selteraGeneric.INI).GetLongFromINI(INIFile, SectionHeader, VarName, nDefault)
    End Function

    Public Function PutIntegerToINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, ByVal Value As Integer) As Boolean
        Return (New selteraGeneric.INI).PutLongToINI(INIFile, SectionHeader, VarName, Value)
    End Function

    Public Function PutStringToINI(ByVal INIFile As String, ByVal SectionHeader As String, ByVal VarName As String, ByVal Value As String) As Boolean
        Return (New selteraGeneric.INI).PutStringToINI(INIFile, SectionHeader, VarName, Value)
    End Function

    ''' <summary>
    ''' The ReadWriteINI* wrappers default to the application INI file, so they throw if
    ''' SetAppINIFile has not run and no file is given.
    ''' </summary>
    Public Function ReadWriteINIBoolean(ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal bDefault As Boolean = False, Optional ByVal INIFile As String = "") As Boolean
        If INIFile = "" Then INIFile = AppINIFile()
        Return (New selteraGeneric.INI).ReadWriteINIBoolean(SectionHeader, VarName, bDefault, INIFile)
    End Function
    Public Function ReadWriteINIString(ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal sDefault As String = "", Optional ByVal INIFile As String = "") As String
        If INIFile = "" Then INIFile = AppINIFile()
        Return (New selteraGeneric.INI).ReadWriteINIString(SectionHeader, VarName, sDefault, INIFile)
    End Function
    Public Function ReadWriteINIDouble(ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal dDefault As Double = 0, Optional ByVal INIFile As String = "") As Double
        If INIFile = "" Then INIFile = AppINIFile()
        Return (New selteraGeneric.INI).ReadWriteINIDouble(SectionHeader, VarName, dDefault, INIFile)
    End Function
    Public Function ReadWriteINIInteger(ByVal SectionHeader As String, ByVal VarName As String, Optional ByVal nDefault As Integer = 0, Optional ByVal INIFile As String = "") As Integer
        If INIFile = "" Then INIFile = AppINIFile()
        Return (New selteraGeneric.INI).ReadWriteINILong(SectionHeader, VarName, nDefault, INIFile)
    End Function

    Public Function LongDirFix(ByVal sPath As String, ByVal nMaxTotalLength As Short) As String
        Return (New selteraGeneric.StringUtilities).LongDirFix(sPath, nMaxTotalLength)
    End Function

    ''' <summary>
    ''' Wraps the single string in an object array for StringUtilities.ExpandString.
    ''' </summary>
    Public Function ExpandString(ByVal sTemplate As String, ByVal sParam As String) As String
        'for cases where translation strings contain one insertion point for a string
        Return (New selteraGeneric.StringUtilities).ExpandString(sTemplate, New Object() {sParam})
    End Function

    ''' <summary>
    ''' Always throws after writing the message to trace output, so control never returns to the
    ''' caller.
    ''' </summary>
    Public Sub InternalError(ByVal sMessage As String)
        Trace.WriteLine("InternalError: " & sMessage)
        Throw New Exception(sMessage)
    End Sub

    Public Function TrimStr(ByVal d As Double) As String
        ' Str always writes "." as the decimal separator and puts a leading space before
        ' non-negative numbers; Trim removes that space, so 3.5 gives "3.5" in any culture.
        TrimStr = Trim(Str(d))
    End Function

    Public Function FormatDoubleForWriting(ByVal d As Double) As String
        ' Culture-independent scientific format with 15 digits after the point and a three-digit
        ' signed exponent, for example 1.5 gives "1.500000000000000E+000".
        Return d.ToString("E15", CultureInfo.InvariantCulture)
    End Function

    Public Function FormatLongForWriting(ByVal l As Long) As String
        Return l.ToString("D", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' bOk receives the result of Control.Focus, and any runtime error, for example from a disposed
    ''' control, is swallowed and reported as bOk False.
    ''' </summary>
    Public Sub SafeSetFocus(ByVal ctr As Control, Optional ByRef bOk As Boolean = False)

        On Error GoTo NOT_OK
        bOk = ctr.Focus
        On Error GoTo 0
        Exit Sub

NOT_OK:
        On Error GoTo 0
        bOk = False

    End Sub

    ''' <summary>
    ''' On OK, sPath is the chosen folder with a trailing backslash; on cancel it is Nothing and
    ''' bValidPath is False.
    ''' </summary>
    Public Sub BrowseForFolderDialog(ByRef sPath As String, ByRef bValidPath As Boolean, _
                                     ByVal sDefaultPath As String)

        Dim oDir As New FolderBrowserDialog

        Using oDir

            If sDefaultPath <> "" Then
                ' The parent folder of sDefaultPath is preselected, so "C:\data\run1\f.txt"
                ' selects "C:\data\run1" but "C:\data\run1" selects "C:\data".
                oDir.SelectedPath = SafeGetDirectoryName(sDefaultPath)
            End If

            bValidPath = (oDir.ShowDialog() = DialogResult.OK)

            If bValidPath Then
                sPath = PathWithBackslash(oDir.SelectedPath)
            Else
                sPath = Nothing
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Returns "" instead of throwing when the path has invalid characters or is too long. A root
    ''' path gives whatever Path.GetDirectoryName returns for it.
    ''' </summary>
    Public Function SafeGetDirectoryName(ByVal sPath As String) As String

        Dim sDirPath As String = ""

        Try
            sDirPath = Path.GetDirectoryName(sPath)
        Catch spe As ArgumentException
            sDirPath = ""
        Catch ae As PathTooLongException
            sDirPath = ""
        End Try

        Return sDirPath

    End Function

    ''' <summary>
    ''' Returns "" instead of throwing when the path holds invalid characters.
    ''' </summary>
    Public Function SafeGetExtension(ByVal sPath As String) As String

        Dim sExtension As String = ""

        Try
            sExtension = Path.GetExtension(sPath)
        Catch ae As ArgumentException
            sExtension = ""
        End Try

        Return sExtension

    End Function

    ''' <summary>
    ''' Returns "" instead of throwing when the path holds invalid characters.
    ''' </summary>
    Public Function SafeGetFileName(ByVal sPath As String) As String

        Dim sFileName As String = ""

        Try
            sFileName = Path.GetFileName(sPath)
        Catch ae As ArgumentException
            sFileName = ""
        End Try

        Return sFileName

    End Function

    Public Sub OpenDialog(ByRef sPath As String, ByRef bValidPath As Boolean, _
                          ByVal sFilter As String, ByVal sDefaultPath As String)

        Dim oBrowseD As OpenFileDialog = New OpenFileDialog

        Using oBrowseD

            If sDefaultPath <> "" Then
                oBrowseD.InitialDirectory = SafeGetDirectoryName(sDefaultPath)
                oBrowseD.FileName = SafeGetFileName(sDefaultPath)
            End If

            oBrowseD.Filter = sFilter

            ' This means if user changes directory, this is the one that comes up the next window
            oBrowseD.RestoreDirectory = True
            ' The user can only confirm a file that already exists.
            oBrowseD.CheckFileExists = True
            oBrowseD.AutoUpgradeEnabled = True

            oBrowseD.ShowReadOnly = False

            Try
                ' If the dialog rejects the prepared folder or file name with
                ' InvalidOperationException, it is shown once more with both cleared. A failure on
                ' that second attempt is not caught.
                bValidPath = (oBrowseD.ShowDialog() = DialogResult.OK)
            Catch ioe As InvalidOperationException
                Trace.WriteLine("Generic.OpenDialog. InvalidOperationException " & ioe.ToString)
                Trace.WriteLine("Clearing InitialDirectory and FileName and retrying...")
                oBrowseD.InitialDirectory = ""
                oBrowseD.FileName = ""
                bValidPath = (oBrowseD.ShowDialog() = DialogResult.OK)
            End Try

            If bValidPath Then
                sPath = oBrowseD.FileName
            Else
                sPath = Nothing
            End If

        End Using

    End Sub

    ' This can be used for multiple filetypes as well
    Public Sub SaveAsDialog(ByRef path As String, ByRef validPath As Boolean, _
                            ByVal initialDir As String, ByVal filter As String, _
                            ByVal caption As String, ByVal initialFilename As String, _
                            ByVal defaultExt As String, ByVal MaxLength As Integer)

        Dim saveDialog As SaveFileDialog = New SaveFileDialog

        Using saveDialog

            ' A non-empty path takes priority over initialDir and initialFilename for the starting
            ' folder and name.
            If path <> "" Then
                saveDialog.InitialDirectory = SafeGetDirectoryName(path)
                saveDialog.FileName = SafeGetFileName(path)
            Else
                saveDialog.InitialDirectory = initialDir
                saveDialog.FileName = initialFilename
            End If

            ' Filter uses Index starting from 1 to n
            saveDialog.Filter = filter

            ' For a multi-filter setup, applied if none specified or filename selected is without extension
            saveDialog.DefaultExt = defaultExt
            saveDialog.Title = caption

            ' This means if user changes directory, this is the one that comes up the next window
            saveDialog.RestoreDirectory = True
            saveDialog.OverwritePrompt = True
            saveDialog.AutoUpgradeEnabled = True
            ' Together with DefaultExt, a name typed without an extension gets one appended.
            saveDialog.AddExtension = True
            saveDialog.ValidateNames = True

            validPath = (saveDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK)

            If validPath Then
                path = saveDialog.FileName
            Else
                path = Nothing
            End If

        End Using

    End Sub

    ''' <summary>
    ''' The default assembly is the one that contains this module. The result is the first
    ''' AssemblyCopyrightAttribute found, or "" if there is none.
    ''' </summary>
    Public Function GetAssemblyCopyright(Optional ByVal asm As Assembly = Nothing) As String
        If asm Is Nothing Then asm = Assembly.GetExecutingAssembly()
        For Each o As Object In asm.GetCustomAttributes(False)
            Dim AssyCopy As AssemblyCopyrightAttribute = TryCast(o, AssemblyCopyrightAttribute)
            If AssyCopy IsNot Nothing Then
                Return AssyCopy.Copyright
            End If
        Next
        Return ""
    End Function

    Public Function GetAssemblyNameString(Optional ByVal asm As Assembly = Nothing) As String
        If asm Is Nothing Then asm = Assembly.GetExecutingAssembly()
        Dim AssyName As AssemblyName = asm.GetName()
        Return AssyName.Name
    End Function

    Public Function GetAssemblyVersionString(Optional ByVal asm As Assembly = Nothing) As String
        If asm Is Nothing Then asm = Assembly.GetExecutingAssembly()
        Dim AssyName As AssemblyName = asm.GetName()
        ' Version.ToString gives all four parts, major.minor.build.revision.
        Return AssyName.Version.ToString
    End Function

    ''' <summary>
    ''' The serializer is built from the object's runtime type rather than T, so derived types write
    ''' their own members. The file is overwritten as UTF-8, and a Nothing obj fails at GetType.
    ''' </summary>
    Public Sub SerializeToXMLFile(Of T)(ByVal filepath As String, ByVal obj As T)

        Dim serializer = New XmlSerializer(obj.GetType)

        Using stream As New StreamWriter(filepath, False, System.Text.Encoding.UTF8)
            serializer.Serialize(stream, obj)
        End Using

    End Sub

    Public Function DeserializeFromXMLFile(Of T)(ByVal filepath As String) As T

        ' The serializer is built from T, so a file written from a derived type whose root element
        ' differs from T's is rejected with InvalidOperationException.
        Dim serializer = New XmlSerializer(GetType(T))
        Dim result As T

        Using stream As New FileStream(filepath, FileMode.Open, FileAccess.Read)
            result = CType(serializer.Deserialize(stream), T)
        End Using

        Return result

    End Function

    ' Sets the combobox dropdown width to the maximum string in the list
    Public Sub Combobox_OnDropDown_AutofitContents(ByVal cbo As ComboBox)

        Try
            ' Starting from the box width means the drop-down is never narrower than the combobox
            ' itself.
            Dim nWidth As Integer = cbo.Width
            ' Scrollbar width is added only when the list holds more items than it can show at
            ' once. Example: width 120, widest text 150 and scrollbar 17 gives 167.
            Dim nVertScrollBarWidth As Integer = If(cbo.Items.Count > cbo.MaxDropDownItems, _
                                                    SystemInformation.VerticalScrollBarWidth, 0)
            For Each obj As Object In cbo.Items
                ' With a DisplayMember set, the text is read late-bound through CallByName, so a
                ' missing property lands in the Catch block.
                Dim nItemWidth = nVertScrollBarWidth + TextRenderer.MeasureText( _
                            If(cbo.DisplayMember = "", obj.ToString, CallByName(obj, cbo.DisplayMember, CallType.Get).ToString) _
                            , cbo.Font).Width
                nWidth = Math.Max(nWidth, nItemWidth)
            Next
            cbo.DropDownWidth = nWidth
        Catch ex As Exception
            Trace.TraceWarning("Exception in mcbo_DropDown event " & ex.ToString)
            ' Any failure falls back to twice the box width.
            cbo.DropDownWidth = cbo.Width * 2
        End Try

    End Sub


    ''' <summary>
    ''' A True stored in the INI file is trusted without probing again. A stored False triggers the
    ''' COM probe, and the result is written back every time. Needs the INI path to be set.
    ''' </summary>
    Public Function bSurferInstalled() As Boolean
        Dim INIFile As String = Generic.AppINIFile
        Dim bInstalledPreviouslyStored As Boolean = Generic.GetBooleanFromINI(INIFile, msINI_SURFER_SECTION, msINI_SURFER_INSTALLED, False)
        Dim bInstalled As Boolean = bInstalledPreviouslyStored
        If Not bInstalled Then bInstalled = bTestIfSurferInstalled()
        Generic.PutBooleanToINI(INIFile, msINI_SURFER_SECTION, msINI_SURFER_INSTALLED, bInstalled)
        Return bInstalled
    End Function

    ' Too slow to call every time!
    Private mbSurferTested As Boolean
    Private mbSurferInstalled As Boolean

    ''' <summary>
    ''' The probe result is kept in mbSurferTested and mbSurferInstalled, so the COM object is
    ''' created at most once per process; later calls only log the elapsed time.
    ''' </summary>
    Private Function bTestIfSurferInstalled() As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()

        If Not mbSurferTested Then
            On Error Resume Next
            Trace.WriteLine("bTestIfSurferInstalled: about to try to CreateObject(""Surfer.Application"")")
            ' The probe creates the COM application by ProgID. Success means it is registered, and
            ' it is asked to Quit at once so it does not stay running.
            Dim Surfer As Object = CreateObject("Surfer.Application")
            If Err.Number <> 0 Then
                Trace.WriteLine("bTestIfSurferInstalled: CreateObject() failed: " & TrimStr(Err.Number) & ", " & Err.Description)
                mbSurferInstalled = False
            Else
                Trace.WriteLine("bTestIfSurferInstalled: CreateObject() succeeded")
                CallByName(Surfer, "Quit", CallType.Method)
                mbSurferInstalled = True
            End If
            On Error GoTo 0
            Surfer = Nothing
            mbSurferTested = True
        End If

        bTestIfSurferInstalled = mbSurferInstalled

        sw.Stop()
        Dim dInterval As Single = sw.ElapsedMilliseconds
        Trace.WriteLine("bTestIfSurferInstalled time delay (milliseconds): " & TrimStr(dInterval))

    End Function

    ''' <summary>
    ''' Same pattern as bSurferInstalled: a stored True is trusted, otherwise the cached COM probe
    ''' runs and its result is saved to the INI file.
    ''' </summary>
    Public Function bExcelInstalled() As Boolean
        Dim INIFile As String = Generic.AppINIFile
        Dim bInstalledPreviouslyStored As Boolean = Generic.GetBooleanFromINI(INIFile, msINI_EXCEL_SECTION, msINI_EXECL_INSTALLED, False)
        Dim bInstalled As Boolean = bInstalledPreviouslyStored
        If Not bInstalled Then bInstalled = bTestIfExcelInstalled()
        Generic.PutBooleanToINI(INIFile, msINI_EXCEL_SECTION, msINI_EXECL_INSTALLED, bInstalled)
        bExcelInstalled = bInstalled
    End Function

    ' Too slow to call every time!
    Private mbExcelTested As Boolean
    Private mbExcelInstalled As Boolean

    ''' <summary>
    ''' Creates the COM object at most once per process through mbExcelTested, asks it to Quit on
    ''' success, and records whether creation raised an error.
    ''' </summary>
    Private Function bTestIfExcelInstalled() As Boolean

        Dim sw As Stopwatch = Stopwatch.StartNew()

        If Not mbExcelTested Then
            On Error Resume Next
            Dim Excel As Object = CreateObject("Excel.Application")
            If Err.Number <> 0 Then
                mbExcelInstalled = False
            Else
                mbExcelInstalled = True
                CallByName(Excel, "Quit", CallType.Method)
            End If
            Excel = Nothing
            mbExcelTested = True
        End If

        sw.Stop()
        Dim dInterval As Single = sw.ElapsedMilliseconds
        Trace.WriteLine("bTestIfExcelInstalled time delay (milliseconds): " & TrimStr(dInterval))

        bTestIfExcelInstalled = mbExcelInstalled

    End Function

    ''' <summary>
    ''' Forwards every argument to SystemUtilities.OpenInExcel, which does the work.
    ''' </summary>
    Public Sub OpenInExcel(ByVal File As String, Optional ByVal FieldDelimiter As String = ",", Optional ByVal USFormat As Boolean = True, Optional ByVal SuppressWarning As Boolean = False, Optional ByVal UseINIFile As Boolean = True, Optional ByVal WindowState As FormWindowStateConstants = FormWindowStateConstants.vbNormal)
        Call (New selteraGeneric.SystemUtilities).OpenInExcel(File, FieldDelimiter, USFormat, SuppressWarning, UseINIFile, WindowState)
    End Sub

End Module
