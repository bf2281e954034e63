''' <summary>
''' A host program's part in the two ways other programs use the editor's classes:
'''   HostExample api &lt;ini&gt; &lt;data file&gt; &lt;output file&gt;
'''   HostExample subscreen &lt;ini&gt; &lt;data file&gt;
''' </summary>
Module Program

    ''' <summary>
    ''' The host's own answer to a fatal error in the editor: stop the host.
    ''' </summary>
    Private Class HostFatalErrorHandler
        Inherits CFatalErrorHandler

        Public Overrides Sub HandleFatalError()
            Console.WriteLine("Fatal error in the editor")
            Environment.Exit(1)
        End Sub
    End Class

    Sub Main(ByVal args() As String)
        If args.Length = 4 AndAlso args(0) = "api" Then
            ReadChangeWrite(args(1), args(2), args(3))
        ElseIf args.Length = 3 AndAlso args(0) = "subscreen" Then
            Dim sText As String = EditInSubscreen(args(1), String.Join(vbCrLf, File.ReadAllLines(args(2))))
            Console.WriteLine(If(sText Is Nothing, "DataChanged: False", "DataChanged: True" & vbNewLine & sText))
        Else
            Console.WriteLine("Usage: HostExample api <ini> <data file> <output file> | subscreen <ini> <data file>")
        End If
    End Sub

    ''' <summary>
    ''' API mode: reads a data file, prints some values, changes one, checks it and writes the file.
    ''' </summary>
    Private Sub ReadChangeWrite(ByVal sINIFile As String, ByVal sDataFile As String, ByVal sOutputFile As String)
        Dim objData As CDataFileContents = CDataFileContents.GetDataFile(sINIFile, sDataFile)
        Console.WriteLine("Title: " & objData.GetMember("GENERAL", "Title").CurrentStringValue)
        Console.WriteLine("Roughness: " & objData.GetMember("GENERAL", "Roughness").CurrentDoubleValue)
        Console.WriteLine("Years: " & objData.GetMember("GENERAL", "Years").CurrentIntegerValue)
        Console.WriteLine("Domain XMax: " & objData.GetCell("DOMAIN", "Extent", "XMax").CurrentDoubleValue)
        objData.GetMember("GENERAL", "Years").CurrentIntegerValue = 10
        Dim sMessage As String = Nothing
        If objData.IsValid(sMessage, Nothing) Then
            objData.WriteDataToFile(sOutputFile)
            Console.WriteLine("Years set to 10 and written to " & sOutputFile)
        Else
            Console.WriteLine("Not valid: " & sMessage)
        End If
    End Sub

    ''' <summary>
    ''' DLL-subscreen mode: shows the editor on the data text and returns the edited text, or Nothing
    ''' when the user saved no change.
    ''' </summary>
    Public Function EditInSubscreen(ByVal sINIFile As String, ByVal sData As String) As String
        QUAD.gnQuadMode = QUAD.QuadModeEnum.gnDLLSUBSCREEN_MODE
        SetAppINIFile(sINIFile)
        SELTERA.QUAD.Globals.SetFatalErrorHandler(New HostFatalErrorHandler)
        Dim objText As New CMultilineStringAsTextFile(sData)
        Using frm As New frmMain With {.PseudoTextFile_DLLSubscreenMode = objText, .HasInitialData = True, .DataTitleBarCaption = "Host's data"}
            frm.ShowDialog()
            If Not frm.DataChanged Then Return Nothing
            Return objText.ToString()
        End Using
    End Function

End Module
