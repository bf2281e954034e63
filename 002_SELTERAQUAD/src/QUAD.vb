' Application-wide helpers share this module: a message-box wrapper titled from the INI file,
' reflection-driven parsing of syntax-file property lines, INI-backed font and template settings,
' icon loading, and substitution of %InstallDir%, %CurrentFile% and %AppINIFile% placeholders in
' command lines. Syntax parsing runs in a set order: ReadSyntaxFileLine cleans a line,
' ReadSyntaxFile_PropertyValueLine converts and assigns it, and ReadMultilineValue consumes a
' ">>>" block. Validation uses two module flags as a handshake: IsCurrentControlInvalid raises the
' suppress flag and moves focus, and Validating handlers then call
' ReportInvalidValueFromValidatingEvent, which records the failure.
Imports System
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Text.RegularExpressions

Imports SELTERA.QUAD.Generic
Imports SELTERA.QUAD.Translations

Public Module QUAD

   Public Enum QuadModeEnum
      gnAPI_MODE = 0
      gnSTANDALONE_MODE = 1
      gnDLLSUBSCREEN_MODE = 2
   End Enum
   Public gnQuadMode As QuadModeEnum = QuadModeEnum.gnAPI_MODE
   ''' <summary>
   ''' While True, validation messages go to Trace instead of a message box; only
   ''' IsCurrentControlInvalid sets it, and its Finally block clears it.
   ''' </summary>
   Private mbSuppressValidationMsgBox As Boolean
   ''' <summary>
   ''' Set by ReportInvalidValueFromValidatingEvent and read back by IsCurrentControlInvalid after
   ''' focus has moved.
   ''' </summary>
   Private mbInvalidValueFound As Boolean
   Public Const gsNO_TEMPLATE_FILE As String = "%NO_TEMPLATE%"

   ''' <summary>
   ''' Inside the project this shadows Interaction.MsgBox. When no title is given, it uses resource
   ''' 10612 until the INI file is known, and after that the INI MainCaption.
   ''' </summary>
   Friend Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
      Static sMainCaption As String

      If Title Is Nothing Then
         If Not bAppINIFileKnown() Then
            Title = gRM.LoadResString(10612)
         Else
            ' The Static caption is read once and then kept, so later INI edits are not seen. An
            ' empty caption is cached as well, because only Nothing triggers the read.
            If sMainCaption Is Nothing Then sMainCaption = GetStringFromINI(AppINIFile(), "Appearance", "MainCaption", "")
            Title = sMainCaption
         End If
      End If

      MsgBox = Interaction.MsgBox(Prompt, Buttons, Title)

   End Function

   Public Function bObjectHasProperty(ByVal obj As Object, ByRef sPropertyName As String, ByRef propertyType As Type) As Boolean
      ' Returns False if the object does not have the property.  If it does have the property then the
      ' exact case-sensitive spelling of the property name is returned in sPropertyName, the correct type
      ' of the property is returned in PropertyType, and the function returns true.

      ' InvokeMember will return the value of any property regardless of its type
      ' (e.g. Integer, String, etc.).  Only a Variant will be able to accept the value however. So,
      ' in order to be able to explicitly specify what type is being accepted to
      ' InvokeMember, I need to find the expected type of the property from
      ' the PropertyInfo object found by GetProperty.

      Dim propinfo As System.Reflection.PropertyInfo

      ' The lookup ignores case and sees public instance properties only. If two properties differ
      ' only by case, GetProperty raises AmbiguousMatchException.
      propinfo = obj.GetType().GetProperty( _
             sPropertyName, _
             System.Reflection.BindingFlags.Public Or _
             System.Reflection.BindingFlags.Instance Or _
             System.Reflection.BindingFlags.IgnoreCase)

      If propinfo Is Nothing Then
         propertyType = Nothing
         bObjectHasProperty = False
      Else
         ' The caller's ByRef name is overwritten with the property's exact spelling, so the later
         ' CallByName uses it.
         sPropertyName = propinfo.Name
         propertyType = propinfo.PropertyType
         bObjectHasProperty = True
      End If

   End Function

   Friend Function ReadSyntaxFileLine(ByVal fil As CAbstractTextFile) As String
      Dim sNextLine As String

      sNextLine = Trim(fil.ReadNextLine)
      ' Trim strips spaces only, so leading tabs are removed here. A line starting with an
      ' apostrophe becomes "", which callers see as blank.
      sNextLine = sNextLine.TrimStart(Chr(9), " "c)
      If Left(sNextLine, 1) = "'" Then sNextLine = "" ' comment line

      ReadSyntaxFileLine = sNextLine

   End Function

   Friend Sub ReadSyntaxFile_PropertyValueLine(ByVal sNextLine As String, ByVal objCurrent As Object, ByVal fil As CAbstractTextFile)
      Dim nEq As Integer
      Dim sMemberName As String
      Dim sValue As String
      Dim propertyType As System.Type = Nothing
      Dim bKeywordFound As Boolean
      Dim vValue As Object
      Dim bError As Boolean
      Dim s As String
      Dim nVal As Long

      ' The line is split at the first "=", so the value may itself contain "=". For example,
      ' "Caption = a=b" gives member "Caption" and value " a=b".
      nEq = InStr(sNextLine, "=")
      If nEq < 1 Then
         Throw New Exception("Unexpected member keyword in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "'")
      End If
      sMemberName = Left(sNextLine, nEq - 1)
      sMemberName = Trim(sMemberName)
      sValue = Mid(sNextLine, nEq + 1)
      sValue = RemoveQuotesFromPath(sValue)

      bKeywordFound = bObjectHasProperty(objCurrent, sMemberName, propertyType)
      If Not bKeywordFound Then
         Throw New Exception("Unrecognised keyword in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "'")
      End If
      ' Enum names are parsed case-insensitively. On Error Resume Next turns a parse failure into
      ' Err, whose number and description go into the thrown message.
      If propertyType.IsEnum Then
        On Error Resume Next
        s = ""
        Err.Clear()
        vValue = [Enum].Parse(propertyType, sValue, True)
        bError = (Err.Number <> 0)
        s = Str(Err.Number) & ", " & Err.Description
        On Error GoTo 0
        If bError Then
          Throw New Exception("Unable to set value: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "', Error " & s)
        End If
      Else
         Select Case propertyType
            Case System.Type.GetType("System.String")
               ' A value of ">>>" starts a block that is read up to a "<<<" line.
               If Trim(sValue) = ">>>" Then
                  vValue = ReadMultilineValue(fil)
               Else
                  vValue = sValue
               End If
            Case System.Type.GetType("System.Double"), System.Type.GetType("System.Single")
              On Error Resume Next
              s = ""
              Err.Clear()
              ' Val reads only the leading numeric part, so "2.5m" gives 2.5 and text with no
              ' leading digits gives 0.
              vValue = Val(sValue)
              bError = (Err.Number <> 0)
              s = Str(Err.Number) & ", " & Err.Description
              On Error GoTo 0
              If bError Then
                Throw New Exception("Expected number: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "'")
              End If
            Case System.Type.GetType("System.Int16"), System.Type.GetType("System.Int32")
              On Error Resume Next
              s = ""
              Err.Clear()
              ' Val's Double is converted to the Long nVal, which rounds (for example "3.7" gives
              ' 4). Range limits of an Int16 property surface only when the value is set below.
              nVal = Val(sValue)
              bError = (Err.Number <> 0)
              s = Str(Err.Number) & ", " & Err.Description
              On Error GoTo 0
              If bError Then
                Throw New Exception("Expected number: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "'")
              End If
              vValue = nVal
            Case System.Type.GetType("System.Boolean")
               ' Besides True and False, Y and N are accepted, in any case.
               Select Case UCase(sValue)
                  Case "TRUE", "Y"
                     vValue = True
                  Case "FALSE", "N"
                     vValue = False
                  Case Else
                     Throw New Exception("Expected True or False: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "'")
               End Select
            ' Property types not listed above, such as Date or Decimal, cannot be set from a
            ' syntax file.
            Case Else
               Throw New Exception("Unexpected propertyType: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "'")
         End Select
      End If

      ' Set the value
      On Error Resume Next
      s = ""
      Err.Clear()
      ' CallByName with vbLet assigns through the property setter. Any exception the setter raises
      ' is reported with its number and description.
      CallByName(objCurrent, sMemberName, vbLet, vValue)
      bError = (Err.Number <> 0)
      s = Str(Err.Number) & ", " & Err.Description
      On Error GoTo 0
      If bError Then
        Throw New Exception("Unable to set value: bad line in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead) & " '" & sNextLine & "', Error " & s)
      End If

   End Sub

   ''' <summary>
   ''' Raw lines are read with ReadNextLine rather than ReadSyntaxFileLine, so indentation and
   ''' apostrophe lines are kept. Each line gets vbCrLf appended, so "a" then "&lt;&lt;&lt;" yields
   ''' "a" &amp; vbCrLf, and an immediate "&lt;&lt;&lt;" yields "".
   ''' </summary>
   Private Function ReadMultilineValue(ByVal fil As CAbstractTextFile) As String
      Dim sValue As String
      Dim sNextLine As String

      sValue = ""
      Do
         If fil.bEndOfFile Then
            Throw New Exception("Unexpected end of file before end of multiline property in syntax file: line #" & TrimStr(fil.NumberOfLastLineRead))
         End If
         sNextLine = fil.ReadNextLine
         If Trim(sNextLine) = "<<<" Then
            ReadMultilineValue = sValue
            Exit Do
         Else
            sValue = sValue & sNextLine & vbCrLf
         End If
      Loop

   End Function

   Public Function GetFontFromINI(ByVal sSectionName As String, ByVal sFontSizeIncrementVariable As String, ByVal sItalicVariable As String, ByVal sBoldVariable As String, ByVal sUnderlineVariable As String, ByVal fFontSizeIncrementDefault As Single, ByVal bItalicDefault As Boolean, ByVal bBoldDefault As Boolean, ByVal bUnderlineDefault As Boolean) As Font

      Dim style As Drawing.FontStyle = FontStyle.Regular
      Dim sizeIncrement As Double
      sizeIncrement = ReadWriteINIDouble(sSectionName, sFontSizeIncrementVariable, fFontSizeIncrementDefault, "")
      If ReadWriteINIBoolean(sSectionName, sItalicVariable, bItalicDefault, "") Then style = style Or FontStyle.Italic
      If ReadWriteINIBoolean(sSectionName, sBoldVariable, bBoldDefault, "") Then style = style Or FontStyle.Bold
      If ReadWriteINIBoolean(sSectionName, sUnderlineVariable, bUnderlineDefault, "") Then style = style Or FontStyle.Underline
      ' The increment is added to the main form's font size: 8.25 plus 1.5 gives 9.75. Each style
      ' flag read as True is ORed in.
      Return New Font(gMainForm.Font.FontFamily, CSng(gMainForm.Font.Size + sizeIncrement), style)

   End Function

   Public Function GetTemplateFile() As String

      ' The sentinel is passed as the default, so a missing setting can be told apart from an
      ' empty one.
      GetTemplateFile = ReadWriteINIString("Behaviour", "TemplateFile", gsNO_TEMPLATE_FILE, "")

   End Function

   Public Sub SetTemplateFile(ByVal sTemplateFile As String)

      Dim bOK As Boolean

      bOK = PutStringToINI(AppINIFile, "Behaviour", "TemplateFile", sTemplateFile)
      If Not bOK Then
         Trace.WriteLine("SetTemplateFile: PutStringToINI failed")
         Throw New Exception("SetTemplateFile: PutStringToINI failed")
      End If
   End Sub

   Const CURRENT_FILE_NAME_PLACEHOLDER_NAME = "CurrentFile"
   Const OVERRIDE_EXTENSION = ":ext=(?<newext>.[^ %]*)"
   ''' <summary>
   ''' The pattern matches an optional double quote, then %CurrentFile, an optional ":ext="
   ''' override, %, and another optional quote. In the override, the "." is unescaped and matches
   ''' any first character, and the extension runs up to a space or %. For example,
   ''' "%CurrentFile:ext=.csv%" captures newext ".csv".
   ''' </summary>
   Const CURRENT_FILE_WITH_OR_WITHOUT_NEW_EXTENSION_PLACEHOLDER = "(" & Chr(34) & ")?%" & CURRENT_FILE_NAME_PLACEHOLDER_NAME & "(" & OVERRIDE_EXTENSION & ")?%(" & Chr(34) & ")?"
   ''' <summary>
   ''' Same as above, except the extension override is required. This lets callers detect that a
   ''' conversion to another extension is wanted.
   ''' </summary>
   Const CURRENT_FILE_WITH_NEW_EXTENSION_PLACEHOLDER = "(" & Chr(34) & ")?%" & CURRENT_FILE_NAME_PLACEHOLDER_NAME & OVERRIDE_EXTENSION & "%(" & Chr(34) & ")?"
   Const APP_INI_FILE_PLACEHOLDER = "%AppINIFile%"

   Public Function ReplaceInstallDir(ByVal sTemplate As String) As String

      ' The forms with a trailing backslash are replaced first. That way the separator after the
      ' placeholder is absorbed into the inserted path rather than kept as well.
      sTemplate = Replace(sTemplate, "%InstallDir%\", PathWithBackslash(My.Application.Info.DirectoryPath))
      sTemplate = Replace(sTemplate, "%InstallDir%", PathWithBackslash(My.Application.Info.DirectoryPath))
      sTemplate = Replace(sTemplate, "%InstallDirWithBackslash%\", PathWithBackslash(My.Application.Info.DirectoryPath))
      sTemplate = Replace(sTemplate, "%InstallDirWithBackslash%", PathWithBackslash(My.Application.Info.DirectoryPath))

      ReplaceInstallDir = sTemplate

   End Function

   Public Function GetImageFromSyntaxFileIconString(ByVal sIconString As String) As Image
      ' It may be a file path, in which case we return the image contained in the file.
      ' Icon files are converted into Bitmaps on the fly.
      ' Otherwise, if the iconString is enclosed with %'s, treat it as a resource name in the object's embedded resources
      ' and return that resource's image.

      Dim v As Object

      ' "%name%" names an embedded resource, so "%Open%" looks up "Open". Setting IgnoreCase on
      ' the shared ResourceManager also affects every later lookup through it.
      If Left(sIconString, 1) = "%" And Right(sIconString, 1) = "%" Then
         Dim sName As String = Mid(sIconString, 2, Len(sIconString) - 2)
         My.Resources.ResourceManager.IgnoreCase = True ' case shouldn't matter
         v = My.Resources.ResourceManager.GetObject(sName)
         If v Is Nothing Then
            Throw New Exception("Unexpected Icon value '" & sIconString & "'")
         ElseIf TypeOf v Is Image Then
            GetImageFromSyntaxFileIconString = DirectCast(v, Image)
         ElseIf TypeOf v Is Icon Then
            GetImageFromSyntaxFileIconString = DirectCast(v, Icon).ToBitmap
         Else
            Throw New Exception("Unexpected type of embedded resource for Icon value '" & sIconString & "'")
         End If
      Else
         ' Any other string is treated as a file path after install-dir substitution.
         ' Image.FromFile keeps that file open for as long as the image exists.
         GetImageFromSyntaxFileIconString = Image.FromFile(ReplaceInstallDir(sIconString))
      End If

   End Function

   ''' <summary>
   ''' Moving focus to the tree view fires Validating on the current control. DoEvents lets those
   ''' handlers run before the flag is read.
   ''' </summary>
   Public Function IsCurrentControlInvalid() As Boolean

      Try
         mbSuppressValidationMsgBox = True
         mbInvalidValueFound = False
         gMainForm.treeView.Focus()
         Application.DoEvents()
         IsCurrentControlInvalid = mbInvalidValueFound
      Finally
         ' The suppress flag is cleared even if a handler throws. mbInvalidValueFound keeps its
         ' value until the next call.
         mbSuppressValidationMsgBox = False
      End Try

   End Function

   Public Sub ReportInvalidValueFromValidatingEvent(ByVal sMessage As String)
      If Not mbSuppressValidationMsgBox Then
         MsgBox(sMessage)
      Else
         Trace.WriteLine("Suppressed validation warning: " & sMessage)
      End If
      ' The flag is set whether the message was shown or only traced.
      mbInvalidValueFound = True
   End Sub

   Public Function GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary(ByVal sCommandLine As String, ByVal bSaveCheck As Boolean) As String
      Dim sPath As String = ""

      ' Currently there is only one data file.  It always has the same extension.  But
      ' if we have other templates which can convert them into other data formats then
      ' we may need to specify that this command line requires the current file to be
      ' converted to a different extension first.  This is specified by:
      ' %CurrentFile:ext=.xxx%
      If Regex.IsMatch(sCommandLine, CURRENT_FILE_WITH_NEW_EXTENSION_PLACEHOLDER, RegexOptions.IgnoreCase) Then
         ' With an extension override, False is passed instead of bSaveCheck. The returned name
         ' then gets the new extension, so "run.dat" with ":ext=.csv" becomes "run.csv".
         sPath = gMainForm.GetCurrentFilenamePromptForSaveIfNecessary(False)
         Dim newExtension As String = Regex.Match(sCommandLine, CURRENT_FILE_WITH_NEW_EXTENSION_PLACEHOLDER, RegexOptions.IgnoreCase).Result("${newext}")
         sPath = Path.ChangeExtension(sPath, newExtension)
      Else
         sPath = gMainForm.GetCurrentFilenamePromptForSaveIfNecessary(bSaveCheck)
      End If
      ' An empty string is returned when the resulting file does not exist. An existing path is
      ' returned quoted.
      If Not File.Exists(sPath) Then sPath = ""

      If sPath <> "" Then sPath = AddQuotesToPath(sPath)
      GetCurrentDataFilenameForMenuIfFileExists_PromptForSaveIfNecessary = sPath

   End Function

   Public Function ReplaceCurrentDataFilename(ByVal sCommandLine As String, ByVal sFilePath As String) As String
      'Replace any CurrentFile references in sCommandLine with sFilePath

      ReplaceCurrentDataFilename = Regex.Replace(sCommandLine, CURRENT_FILE_WITH_OR_WITHOUT_NEW_EXTENSION_PLACEHOLDER, sFilePath, RegexOptions.IgnoreCase)

   End Function

   Public Function UsesCurrentDataFile(ByVal sCommandLine As String) As Boolean

      UsesCurrentDataFile = Regex.IsMatch(sCommandLine, CURRENT_FILE_WITH_OR_WITHOUT_NEW_EXTENSION_PLACEHOLDER, RegexOptions.IgnoreCase)

   End Function

   Public Function ReplaceAppIniFilename(ByVal sCommandLine As String) As String
      'Replace any AppINIFile references in sCommandLine with the application INI file path

      ReplaceAppIniFilename = Regex.Replace(sCommandLine, APP_INI_FILE_PLACEHOLDER, AppINIFile, RegexOptions.IgnoreCase)

   End Function

End Module
