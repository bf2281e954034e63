''' <summary>
''' A data file read, changed, validated and written back through the API that other programs use.
''' </summary>
Public Class DataFileTests

    ''' <summary>
    ''' A program using the classes directly runs them in API mode.
    ''' </summary>
    Private Shared Function DataPath(ByVal sName As String) As String
        ' The mode is set on every call, so it is in place before GetDataFile runs, whichever test
        ' runs first.
        QUAD.gnQuadMode = QUAD.QuadModeEnum.gnAPI_MODE
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", sName)
    End Function

    <Fact>
    Public Sub ReadChangeValidateWrite()
        ' GetDataFile takes the INI that defines the sections and members, then the data file to
        ' read into them.
        Dim objFile As CDataFileContents = CDataFileContents.GetDataFile(DataPath("api.ini"), DataPath("api.dat"))
        Assert.Equal("First", objFile.GetMember("RUN", "Title").CurrentStringValue)
        Assert.Equal(12.5, objFile.GetMember("RUN", "Height").CurrentDoubleValue)
        Assert.Equal(2, objFile.GetMember("RUN", "Count").CurrentIntegerValue)
        Assert.Equal("U", objFile.GetMember("RUN", "Kind").CurrentStringValue)

        objFile.GetMember("RUN", "Height").CurrentDoubleValue = 40
        Dim sMessage As String = Nothing
        Assert.True(objFile.IsValid(sMessage, Nothing), sMessage)
        Dim sOut As String = Path.GetTempFileName()
        objFile.WriteDataToFile(sOut)
        ' The output is the header line, then a " " line before each section name, then the values
        ' in member order. Doubles are written in 16-digit E format, so 40 becomes
        ' 4.000000000000000E+001.
        Assert.Equal(New String() {"API TEST FILE", " ", "RUN", "First", "4.000000000000000E+001", "2", "U", " ", "EXTRA", "Y", "3.000000000000000E+000"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub DisabledMembersAndSwitchedOffSectionsAreLeftOut()
        Dim objFile As CDataFileContents = CDataFileContents.GetDataFile(DataPath("api.ini"), DataPath("api.dat"))
        Dim sOut As String = Path.GetTempFileName()
        objFile.GetMember("EXTRA", "UseDepth").CurrentBooleanValue = False
        objFile.WriteDataToFile(sOut)
        ' With UseDepth false, EXTRA is written as just "N", and the double that followed it is
        ' left out.
        Assert.Equal(New String() {" ", "EXTRA", "N"}, File.ReadAllLines(sOut).Skip(7).ToArray())
        objFile.GetSection("EXTRA").SwitchedOn = False
        objFile.WriteDataToFile(sOut)
        ' A switched-off section writes nothing, so only the first seven lines (header plus RUN)
        ' remain.
        Assert.Equal(7, File.ReadAllLines(sOut).Length)
    End Sub

    <Fact>
    Public Sub OlderHeaderIsUpgradedAndUnknownHeaderRefused()
        ' Only the INI is given here, so no data is read until ReadDataFromFile.
        Dim objFile As CDataFileContents = CDataFileContents.GetDataFile(DataPath("api.ini"))
        Dim sOld As String = Path.GetTempFileName()
        File.WriteAllLines(sOld, New String() {"API TEST FILE V0"}.Concat(File.ReadAllLines(DataPath("api.dat")).Skip(1)))
        Dim bCancelled As Boolean
        ' The older header makes the read ask before upgrading. Answering Yes reads the file and
        ' leaves the contents dirty, since they differ from what is on disk.
        Dim texts As List(Of String) = WithDialogs(Sub() objFile.ReadDataFromFile(sOld, True, bCancelled), "Yes")
        Assert.Equal("This data file is in an older format. Upgrade it to the current format?", Assert.Single(texts))
        Assert.False(bCancelled)
        Assert.True(objFile.IsDirty())
        Assert.Equal("First", objFile.GetMember("RUN", "Title").CurrentStringValue)

        File.WriteAllLines(sOld, New String() {"SOME OTHER FILE"})
        ' A header the INI does not know is refused with an exception that quotes the expected
        ' header.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() objFile.ReadDataFromFile(sOld, True, bCancelled))
        Assert.Contains("is not the expected ""API TEST FILE""", ex.Message)
    End Sub

    <Fact>
    Public Sub ResetAfterRefusedFileKeepsNoReadValue()
        Dim objFile As CDataFileContents = CDataFileContents.GetDataFile(DataPath("api.ini"), DataPath("api.dat"))
        Dim sBad As String = Path.GetTempFileName()
        ' The first eight lines, ending with the blank line after RUN, are followed by a section
        ' name the INI does not define, so the read throws partway through.
        File.WriteAllLines(sBad, File.ReadAllLines(DataPath("api.dat")).Take(8).Concat({"UNKNOWN"}))
        Dim bCancelled As Boolean
        Assert.ThrowsAny(Of Exception)(Sub() objFile.ReadDataFromFile(sBad, True, bCancelled))
        objFile.ResetData()
        ' After ResetData, Kind is R rather than the U the data file held, so no value read
        ' earlier survives.
        Assert.Equal("R", objFile.GetMember("RUN", "Kind").CurrentStringValue)
    End Sub

    <Fact>
    Public Sub OutOfRangeValueIsInvalid()
        Dim objFile As CDataFileContents = CDataFileContents.GetDataFile(DataPath("api.ini"), DataPath("api.dat"))
        ' A count of 9 is above the member's maximum of 5, so validation fails.
        objFile.GetMember("RUN", "Count").CurrentIntegerValue = 9
        Dim sMessage As String = Nothing
        Assert.False(objFile.IsValid(sMessage, Nothing))
        Assert.Contains("greater than the maximum of 5", sMessage)

        ' A too long text names its field, which the main form then focuses.
        objFile.GetMember("RUN", "Count").CurrentIntegerValue = 2
        objFile.GetMember("RUN", "Title").CurrentStringValue = "Much too long"
        Dim ctr As Windows.Forms.Control = Nothing
        ' The overload with a third argument also hands back the control of the failing member.
        Assert.False(objFile.IsValid(sMessage, Nothing, ctr))
        Assert.Contains("longer than 10 characters", sMessage)
        Assert.Equal("Much too long", ctr.Text)
    End Sub

End Class
