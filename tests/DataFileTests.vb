''' <summary>
''' A data file read, changed, validated and written back through the API that other programs use.
''' </summary>
Public Class DataFileTests

    ''' <summary>
    ''' A program using the classes directly runs them in API mode.
    ''' </summary>
    Private Shared Function DataPath(ByVal sName As String) As String
        QUAD.gnQuadMode = QUAD.QuadModeEnum.gnAPI_MODE
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", sName)
    End Function

    <Fact>
    Public Sub ReadChangeValidateWrite()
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
        Assert.Equal(New String() {"API TEST FILE", " ", "RUN", "Y", "First", "4.000000000000000E+001", "2", "U"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub OutOfRangeValueIsInvalid()
        Dim objFile As CDataFileContents = CDataFileContents.GetDataFile(DataPath("api.ini"), DataPath("api.dat"))
        objFile.GetMember("RUN", "Count").CurrentIntegerValue = 9
        Dim sMessage As String = Nothing
        Assert.False(objFile.IsValid(sMessage, Nothing))
        Assert.Contains("greater than the maximum of 5", sMessage)
    End Sub

End Class
