''' <summary>
''' Upgrade from file version 5 to 6
''' </summary>
Public Class CUAIUpgrade_FV5_to_FV6
    Inherits CAbstractCustomUpgradeLogic

#Region "Interface"

    ''' <summary>
    ''' The external file is read only when IGPFILE is switched on. bSuccess starts True and only a
    ''' parse failure turns it False.
    ''' </summary>
    Public Overrides Sub ApplyLogic(oldFile As CDataFileContents, newFile As CDataFileContents, bSilent As Boolean, ByRef bSuccess As Boolean)
        bSuccess = True
        Dim oldSection As CSection = oldFile.GetSection("IGPFILE")
        If oldSection.SwitchedOn Then
            ' Open current IGP file.
            Dim sIGPFilePath As String = oldSection.GetMember("sIGPFilePath_UAI").CurrentStringValue
            UpgradeIGPSection(sIGPFilePath, newFile, bSilent, bSuccess)
        End If
    End Sub

#End Region

#Region "Implementation"

    ''' <summary>
    ''' Parses the block from "&amp;INTELLI_PARAMS" to "/". Any failure returns early with bSuccess
    ''' False, leaving the sections partly set.
    ''' </summary>
    Private Sub UpgradeIGPSection(sIGPFilePath As String, newFile As CDataFileContents, bSilent As Boolean, ByRef bSuccess As Boolean)
        Dim newSection1, newSection2 As CSection
        newSection1 = newFile.GetSection("IGPALONGLOCATIONS")
        newSection2 = newFile.GetSection("IGPINCLUDESOURCES")
        ' This section is switched on whenever the file is parsed. IGPINCLUDESOURCES depends on
        ' the flags read below.
        newSection1.SwitchedOn = True

        Dim sLine, sVarName, sVarValue, sVarNameUCase As String
        Dim nPosEqualSign, nPos1 As Integer
        Dim nVariableCount_RoadsForIGP As Integer = 0
        Dim nVariableCount_AircraftForIGP As Integer = 0
        Dim nSpecifyRoadSrcs As Integer = 0
        Dim nSpecifyAircraftSrcs As Integer = 0

        Dim filIGP As New CTextFile
        filIGP.Path = sIGPFilePath
        filIGP.BeginReading()
        ' Loop to find the beginning of the namelist (stops when &INTELLI_PARAMS is read in.
        Do
            If filIGP.bEndOfFile() Then
                If Not bSilent Then
                    MsgBox("Could not read IGP file: expected &INTELLI_PARAMS", MsgBoxStyle.OkOnly, Nothing)
                End If
                bSuccess = False
                Return
            End If
            sLine = filIGP.ReadNextLine()
        Loop Until Trim(UCase(sLine)) = "&INTELLI_PARAMS"
        ' Loop to read each input line of the namelist until the end of the namelist is found (= delimiter "/").
        Do
            If filIGP.bEndOfFile() Then
                If Not bSilent Then
                    MsgBox("Could not read IGP file: expected a namelist terminator '/'", MsgBoxStyle.OkOnly, Nothing)
                End If
                bSuccess = False
                Return
            End If
            sLine = filIGP.ReadNextLine()
            ' A "!" anywhere starts a comment, even inside a value, and the rest of the line is
            ' dropped before "=" is searched.
            nPos1 = InStr(sLine, "!")
            If nPos1 > 0 Then
                ' Remove any comment, including comments at the end of a line.
                sLine = Left(sLine, nPos1 - 1)
            End If
            ' Lines without "=", such as "/", set nothing. Everything after the first "=" is the
            ' value, so "A=1, B=2" gives value "1, B=2", which Val reads as 1.
            nPosEqualSign = InStr(sLine, "=")
            If nPosEqualSign > 0 Then
                sVarName = Left(sLine, nPosEqualSign - 1)
                sVarValue = Mid(sLine, nPosEqualSign + 1)
                sVarNameUCase = UCase(Trim(sVarName))
                ' Names are matched case-insensitively, and any unknown name fails the whole
                ' upgrade.
                Select Case sVarNameUCase
                    Case "LIMITPOINTSROADS"
                        ' This variable only controls whether or not the user is allowed to modify the 
                        ' number of discrete points along roads in the Det IGP (but can't modify it 
                        ' in QUAD since the option to IGP the meteorological data is set to 'No').
                        newSection1.GetMember("nPointsAlongRoad").CurrentIntegerValue = CInt(Val(sVarValue))
                    Case "LIMITPOINTSLINES"
                        ' This variable only controls whether or not the user is allowed to modify the 
                        ' number of discrete points along lines in the Det IGP (but can't modify it 
                        ' in QUAD since the option to IGP the meteorological data is set to 'No').
                        newSection1.GetMember("nPointsAlongLine").CurrentIntegerValue = CInt(Val(sVarValue))
                    Case "LIMITPOINTSAIRCRAFT"
                        ' This variable only controls whether or not the user is allowed to modify the 
                        ' number of discrete points along an flight path in the Det IGP (but can't modify 
                        ' it in QUAD since the option to IGP the meteorological data is set to 'No').
                        newSection1.GetMember("nPointsAlongAircraft").CurrentIntegerValue = CInt(Val(sVarValue))
                    Case "PERCENTAGESPACING"
                        newSection1.GetMember("PercentSpacing").CurrentDoubleValue = Val(sVarValue)
                    Case "ACTUALSPACING"
                        newSection1.GetMember("AbsoluteSpacing").CurrentDoubleValue = Val(sVarValue)
                    Case "INTERPOLATEPOINTS"
                        ' Only exactly "0" or "1", after trimming, is accepted.
                        If Trim(sVarValue) <> "0" And Trim(sVarValue) <> "1" Then
                            If Not bSilent Then
                                MsgBox("Could not read IGP file: invalid value for INTERPOLATEPOINTS", MsgBoxStyle.OkOnly, Nothing)
                            End If
                            bSuccess = False
                            Return
                        End If
                        newSection1.GetMember("bInterpolatePoints").CurrentBooleanValue = (Trim(sVarValue) = "1")
                    Case "SPECIFYROADSRCS"
                        ' Flag to specify road sources for the IGP.
                        nSpecifyRoadSrcs = CInt(Val(sVarValue))
                    Case "NUMBERROADSRCSFORIGP"
                        ' Number of road sources to be used in the IGP.
                        nVariableCount_RoadsForIGP = CInt(Val(sVarValue))
                    Case "SPECIFYAIRCRAFTSRCS"
                        ' Flag to specify aircraft sources for the IGP.
                        nSpecifyAircraftSrcs = CInt(Val(sVarValue))
                    Case "NUMBERAIRCRAFTSRCSFORIGP"
                        ' Number of aircraft sources to be used in the IGP.
                        nVariableCount_AircraftForIGP = CInt(Val(sVarValue))
                    Case Else
                        If Not bSilent Then
                            MsgBox("Could not read IGP file: unexpected variable '" & sVarName & "'", MsgBoxStyle.OkOnly, Nothing)
                        End If
                        bSuccess = False
                        Return
                End Select
            End If
        Loop Until Trim(UCase(sLine)) = "/"

        newSection2.SwitchedOn = (nSpecifyRoadSrcs <> 0 Or nSpecifyAircraftSrcs <> 0)

        Dim oldData As CMultilineStringAsTextFile
        Dim i As Integer
        ' After "/", the roads names come first and then the aircraft names, one per line, with
        ' counts from the NUMBER...FORIGP variables. The file must follow this order.
        If nSpecifyRoadSrcs = 0 Then
            newSection2.GetMember("RoadsType").CurrentStringValue = "0"
        Else
            newSection2.GetMember("RoadsType").CurrentStringValue = "2"
            oldData = New CMultilineStringAsTextFile
            ' The stream is the count line followed by the names, the same layout as the other
            ' array streams.
            oldData.AddLine(TrimStr(nVariableCount_RoadsForIGP))
            For i = 1 To nVariableCount_RoadsForIGP
                sLine = filIGP.ReadNextLine()
                oldData.AddLine(sLine)
            Next
            oldData.BeginReading()
            Dim newMember1 As CSectionMember = newSection2.GetMember("RoadsForIGP")
            newMember1.ReadDataFromFile(oldData)
            newMember1.ReadDataFromFileComplete()
        End If

        If nSpecifyAircraftSrcs = 0 Then
            newSection2.GetMember("AircraftType").CurrentStringValue = "0"
        Else
            newSection2.GetMember("AircraftType").CurrentStringValue = "2"
            oldData = New CMultilineStringAsTextFile
            oldData.AddLine(TrimStr(nVariableCount_AircraftForIGP))
            For i = 1 To nVariableCount_AircraftForIGP
                sLine = filIGP.ReadNextLine()
                oldData.AddLine(sLine)
            Next
            oldData.BeginReading()
            Dim newMember2 As CSectionMember = newSection2.GetMember("AircraftForIGP")
            newMember2.ReadDataFromFile(oldData)
            newMember2.ReadDataFromFileComplete()
        End If

    End Sub

#End Region

End Class
