' Stand-in for the maker's utility library selteraGeneric, which cannot be had here: a plain INI
' reader and writer, the string utilities, activation of the program's own windows, the hand-over
' of a file to Excel and the base type of the translation manager. Only the members the program
' calls are here.
Imports System.Globalization
Imports System.Text

Namespace selteraGeneric

    Public Class INI

        Private Shared msAppPath As String = ""
        Private Shared msExeName As String = ""

        Public Sub InitialiseAppProperties(ByVal sAppPath As String, ByVal sExeName As String)
            msAppPath = sAppPath
            msExeName = sExeName
        End Sub

        ' "" stands for the application's own INI file, <exe name>.ini in the application folder.
        Private Shared Function FileOrAppINI(ByVal sFile As String) As String
            If sFile <> "" Then Return sFile
            Return Path.Combine(msAppPath, msExeName & ".ini")
        End Function

        ' Returns Nothing when the file, the section or the key is missing. Section and key names
        ' ignore case, as in Windows INI files; one pair of quotes round a value is removed.
        Private Shared Function ReadValue(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String) As String
            sFile = FileOrAppINI(sFile)
            If Not File.Exists(sFile) Then Return Nothing
            Dim bInSection As Boolean = False
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim s As String = sLine.Trim()
                If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                    bInSection = String.Equals(s.Substring(1, s.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
                ElseIf bInSection AndAlso s.Contains("=") AndAlso Not s.StartsWith(";") Then
                    Dim nEq As Integer = s.IndexOf("="c)
                    If String.Equals(s.Substring(0, nEq).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                        Dim sValue As String = s.Substring(nEq + 1).Trim()
                        If sValue.Length >= 2 AndAlso sValue.StartsWith("""") AndAlso sValue.EndsWith("""") Then
                            sValue = sValue.Substring(1, sValue.Length - 2)
                        End If
                        Return sValue
                    End If
                End If
            Next
            Return Nothing
        End Function

        ' Replaces the key's line, or adds the key (and the section) when missing.
        Private Shared Function WriteValue(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String) As Boolean
            sFile = FileOrAppINI(sFile)
            Dim lines As New List(Of String)
            If File.Exists(sFile) Then lines.AddRange(File.ReadAllLines(sFile))
            Dim nSectionLine As Integer = -1
            Dim nInsertAt As Integer = -1
            For i As Integer = 0 To lines.Count - 1
                Dim s As String = lines(i).Trim()
                If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                    If nSectionLine >= 0 Then Exit For
                    If String.Equals(s.Substring(1, s.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase) Then
                        nSectionLine = i
                        nInsertAt = i + 1
                    End If
                ElseIf nSectionLine >= 0 AndAlso s <> "" Then
                    nInsertAt = i + 1
                    Dim nEq As Integer = s.IndexOf("="c)
                    If nEq > 0 AndAlso String.Equals(s.Substring(0, nEq).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                        lines(i) = sKey & "=" & sValue
                        File.WriteAllLines(sFile, lines.ToArray())
                        Return True
                    End If
                End If
            Next
            If nSectionLine < 0 Then
                lines.Add("[" & sSection & "]")
                nInsertAt = lines.Count
            End If
            lines.Insert(nInsertAt, sKey & "=" & sValue)
            File.WriteAllLines(sFile, lines.ToArray())
            Return True
        End Function

        Private Shared Function ParseBoolean(ByVal sValue As String, ByVal bDefault As Boolean) As Boolean
            Select Case UCase(sValue)
                Case "TRUE", "Y", "YES", "1", "-1" : Return True
                Case "FALSE", "N", "NO", "0" : Return False
                Case Else : Return bDefault
            End Select
        End Function

        Private Shared Function ParseDouble(ByVal sValue As String, ByVal dDefault As Double) As Double
            Dim d As Double
            If Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return dDefault
        End Function

        Public Function GetStringFromINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
            Dim s As String = ReadValue(sFile, sSection, sKey)
            Return If(s Is Nothing, sDefault, s)
        End Function

        Public Function GetBooleanFromINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal bDefault As Boolean) As Boolean
            Return ParseBoolean(ReadValue(sFile, sSection, sKey), bDefault)
        End Function

        Public Function GetDoubleFromINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal dDefault As Double) As Double
            Return ParseDouble(ReadValue(sFile, sSection, sKey), dDefault)
        End Function

        Public Function GetLongFromINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal nDefault As Integer) As Integer
            Return CInt(ParseDouble(ReadValue(sFile, sSection, sKey), nDefault))
        End Function

        Public Function PutStringToINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String) As Boolean
            Return WriteValue(sFile, sSection, sKey, sValue)
        End Function

        Public Function PutBooleanToINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal bValue As Boolean) As Boolean
            Return WriteValue(sFile, sSection, sKey, If(bValue, "True", "False"))
        End Function

        Public Function PutLongToINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal nValue As Integer) As Boolean
            Return WriteValue(sFile, sSection, sKey, nValue.ToString(CultureInfo.InvariantCulture))
        End Function

        ' The ReadWrite forms read a key and write the default back when the key is missing.
        Public Function ReadWriteINIString(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sFile As String) As String
            Dim s As String = ReadValue(sFile, sSection, sKey)
            If s Is Nothing Then
                WriteValue(sFile, sSection, sKey, sDefault)
                Return sDefault
            End If
            Return s
        End Function

        Public Function ReadWriteINIBoolean(ByVal sSection As String, ByVal sKey As String, ByVal bDefault As Boolean, ByVal sFile As String) As Boolean
            Return ParseBoolean(ReadWriteINIString(sSection, sKey, If(bDefault, "True", "False"), sFile), bDefault)
        End Function

        Public Function ReadWriteINIDouble(ByVal sSection As String, ByVal sKey As String, ByVal dDefault As Double, ByVal sFile As String) As Double
            Return ParseDouble(ReadWriteINIString(sSection, sKey, dDefault.ToString(CultureInfo.InvariantCulture), sFile), dDefault)
        End Function

        Public Function ReadWriteINILong(ByVal sSection As String, ByVal sKey As String, ByVal nDefault As Integer, ByVal sFile As String) As Integer
            Return CInt(ReadWriteINIDouble(sSection, sKey, nDefault, sFile))
        End Function

    End Class

    Public Class StringUtilities

        Public Function PathWithBackslash(ByVal sPath As String) As String
            If sPath = "" OrElse sPath.EndsWith("\") OrElse sPath.EndsWith("/") Then Return sPath
            Return sPath & Path.DirectorySeparatorChar
        End Function

        Public Function DPDelimiter() As String
            Return CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End Function

        ' Shortens a path for display to at most nMaxTotalLength characters, keeping its start and
        ' as much of its end as fits: "C:\a\b\c\file.txt" can become "C:\...\c\file.txt".
        Public Function LongDirFix(ByVal sPath As String, ByVal nMaxTotalLength As Short) As String
            If sPath Is Nothing OrElse sPath.Length <= nMaxTotalLength Then Return sPath
            Dim nHead As Integer = Math.Min(3, Math.Max(0, nMaxTotalLength - 4))
            Dim nTail As Integer = Math.Max(0, nMaxTotalLength - nHead - 3)
            Return sPath.Substring(0, nHead) & "..." & sPath.Substring(sPath.Length - nTail)
        End Function

        ' Fills %1, %2, ... of the template with the arguments, in order.
        Public Function ExpandString(ByVal sTemplate As String, ByVal ParamArray args() As Object) As String
            Dim sb As New StringBuilder(sTemplate)
            For i As Integer = args.Length To 1 Step -1
                sb.Replace("%" & i, CStr(args(i - 1)))
            Next
            Return sb.ToString()
        End Function

    End Class

    ' Windows are those of this program's own forms, found by their handle.
    Public Class VisualUtilities

        Private Shared Function FindForm(ByVal hWnd As Integer) As Form
            For Each frm As Form In Application.OpenForms
                Dim nHandle As Integer = 0
                Try
                    nHandle = CInt(frm.Invoke(Function() frm.Handle.ToInt32()))
                Catch ex As InvalidOperationException
                End Try
                If nHandle = hWnd Then Return frm
            Next
            Return Nothing
        End Function

        Public Sub RestoreWindow(ByVal hWnd As Integer)
            Dim frm As Form = FindForm(hWnd)
            If frm Is Nothing Then Return
            frm.Invoke(Sub()
                           If frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
                       End Sub)
        End Sub

        Public Sub WindowActivateAndRestore(ByVal hWnd As Integer)
            RestoreWindow(hWnd)
            Dim frm As Form = FindForm(hWnd)
            If frm IsNot Nothing Then frm.Invoke(Sub() frm.Activate())
        End Sub

    End Class

    Public Class SystemUtilities

        ' Excel is not on this machine: a plain stand-in window shows the file as a table, its fields
        ' split at the delimiter.
        Public Sub OpenInExcel(ByVal sFile As String, ByVal sFieldDelimiter As String, ByVal bUSFormat As Boolean,
                               ByVal bSuppressWarning As Boolean, ByVal bUseINIFile As Boolean, ByVal nWindowState As VBRUN.FormWindowStateConstants)
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim fields() As String = sLine.Split(New String() {sFieldDelimiter}, StringSplitOptions.None)
                While grid.ColumnCount < fields.Length
                    grid.Columns.Add("C" & grid.ColumnCount, ChrW(AscW("A"c) + grid.ColumnCount Mod 26))
                End While
                grid.Rows.Add(fields)
            Next
            Dim frm As New Form With {.Text = "Excel - " & Path.GetFileName(sFile), .Width = 600, .Height = 400, .WindowState = CType(nWindowState, FormWindowState)}
            frm.Controls.Add(grid)
            frm.Show()
        End Sub

    End Class

    ' The translation manager's base type: a table of strings by id.
    Public Class ResourceManager

        Protected mStrings As New Dictionary(Of Integer, String)
        Protected msSource As String = ""

        Public Function LoadResString(ByVal nID As Integer) As String
            Dim s As String = Nothing
            If Not mStrings.TryGetValue(nID, s) Then
                Throw New KeyNotFoundException("No string with id " & nID & " in " & msSource)
            End If
            Return s
        End Function

        Public Function ExpandTranslation(ByVal nID As Integer, ByVal ParamArray args() As Object) As String
            Return (New StringUtilities).ExpandString(LoadResString(nID), args)
        End Function

    End Class

End Namespace
