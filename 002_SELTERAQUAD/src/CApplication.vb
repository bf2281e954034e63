''' <summary>
''' Exposes the loaded data file contents to the Mapper through the IApplication interface it
''' implements. The constructor stores the contents object. The layer methods walk its sections and
''' their members, and they consider only members flagged as Mapper layers. Naming and file
''' information come from the application's INI settings and executable path, while ShowInterface
''' shows the main form.
''' </summary>
Public Class CApplication
    Implements SELTERAMapper.IApplication

    Private mobjDataFileContents As CDataFileContents

    Public Sub New(ByVal cDataFileContents As CDataFileContents)
        mobjDataFileContents = cDataFileContents
    End Sub

    Public Function DisplayName() As String Implements SELTERAMapper.IApplication.DisplayName
        Dim sMainCaption As String

        ' The main caption from the application INI file, defaulting to "QUAD", becomes the
        ' default for the MapperQUAD DisplayName lookup.
        sMainCaption = GetStringFromINI(AppINIFile(), "Appearance", "MainCaption", "QUAD")
        Return ReadWriteINIString("MapperQUAD", "DisplayName", sMainCaption)
    End Function

    Public Function EPSGCode() As Integer Implements SELTERAMapper.IApplication.EPSGCode
        Return 0
    End Function

    Public Function EPSGFriendlyName() As String Implements SELTERAMapper.IApplication.EPSGFriendlyName
        Return "Undefined Cartesian"
    End Function

    Public Function EXEName() As String Implements SELTERAMapper.IApplication.EXEName
        Return sAppExeName(True)
    End Function

    Public Function INIFile() As String Implements SELTERAMapper.IApplication.INIFile
        Return AppINIFile()
    End Function

    Public Function GetLayer(ByVal LayerType As Short) As SELTERAMapper._ILayer Implements SELTERAMapper.IApplication.GetLayer
        ' Returns the first match in section order, so if two members share a layer type only the
        ' earlier one is reachable; returns Nothing when none match.
        For Each objSection As CSection In mobjDataFileContents.Sections
            For Each objMember As CSectionMember In objSection.mcolMembers
                If objMember.IsMapperLayer Then
                    If LayerType = objMember.MapperLayerType Then
                        Return objMember.GetMapperLayer()
                    End If
                End If
            Next
        Next
        Return Nothing
    End Function

    Public Sub GetLayerNames(ByRef LayerNames As System.Array, ByRef LayerTypes As System.Array) Implements SELTERAMapper.IApplication.GetLayerNames
        ' The query is deferred and is enumerated once for each array below; both passes use the
        ' same ordering, so LayerNames(i) and LayerTypes(i) describe the same layer.
        Dim qryDataFiles =
            From sec In mobjDataFileContents.Sections
            From mem In sec.mcolMembers
            Where mem.IsMapperLayer
            Order By mem.MapperLayerZOrder, sec.Folder, mem.MapperLayerName
            Select mem.MapperLayerName, mem.MapperLayerType

        LayerNames = qryDataFiles.Select(Function(mem) mem.MapperLayerName).ToArray()
        LayerTypes = qryDataFiles.Select(Function(mem) mem.MapperLayerType).ToArray()
    End Sub

    Public Function Path() As String Implements SELTERAMapper.IApplication.Path
        Return My.Application.Info.DirectoryPath
    End Function

    Public Sub ShowInterface() Implements SELTERAMapper.IApplication.ShowInterface
        Globals.gMainForm.Show()
    End Sub

End Class
