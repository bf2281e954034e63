' Exposes the loaded data file's mapper layers and the application's settings to the mapper
' through the IApplication interface. Both layer queries walk every section's members in the
' CDataFileContents given at construction and keep only those flagged as mapper layers.
Imports SELTERAMapper

Public Class CApplication : Implements SELTERAMapper.IApplication
    Private mobjDataFileContents As CDataFileContents

    Public Sub New(cDataFileContents As CDataFileContents)
        mobjDataFileContents = cDataFileContents
    End Sub

    Public Function DisplayName() As String Implements SELTERAMapper.IApplication.DisplayName
        Dim sMainCaption As String

        ' The caption from the Appearance section, or "QUAD" when it is absent, is passed as the
        ' default for the MapperQUAD DisplayName setting.
        sMainCaption = GetStringFromINI(AppINIFile, "Appearance", "MainCaption", "QUAD")
        Return ReadWriteINIString("MapperQUAD", "DisplayName", sMainCaption, "")
    End Function

    Public Function EPSGCode() As Integer Implements SELTERAMapper.IApplication.EPSGCode
        ' No EPSG code is reported, and EPSGFriendlyName describes the coordinates only as
        ' undefined Cartesian.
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

    ''' <summary>
    ''' The first match in section order, then member order, wins, so a later layer of the same type
    ''' is never returned; Nothing means no layer has that type.
    ''' </summary>
    Public Function GetLayer(LayerType As Short) As SELTERAMapper._ILayer Implements _IApplication.GetLayer
        For Each sect In mobjDataFileContents.Sections
            For Each mem In sect.mcolMembers
                If mem.IsMapperLayer AndAlso LayerType = mem.MapperLayerType Then
                    Return mem.GetMapperLayer
                End If
            Next mem
        Next sect
        Return Nothing
    End Function

    Public Sub GetLayerNames(ByRef LayerNames As Array, ByRef LayerTypes As Array) Implements SELTERAMapper.IApplication.GetLayerNames
        ' The sort is by Z-order, then section folder, then layer name, so entry i of LayerNames
        ' pairs with entry i of LayerTypes.
        Dim layersByTypeAndName = From sec In mobjDataFileContents.Sections
                                  From mem In sec.mcolMembers
                                  Where mem.IsMapperLayer
                                  Order By mem.MapperLayerZOrder, sec.Folder, mem.MapperLayerName
                                  Select mem.MapperLayerName, mem.MapperLayerType
        ' The query is deferred and runs again for each Select, but the stable sort gives both
        ' arrays the same order.
        LayerNames = layersByTypeAndName.Select(Function(mem) mem.MapperLayerName).ToArray
        LayerTypes = layersByTypeAndName.Select(Function(mem) mem.MapperLayerType).ToArray
    End Sub

    Public Function Path() As String Implements SELTERAMapper.IApplication.Path
        Return My.Application.Info.DirectoryPath
    End Function

    Public Sub ShowInterface() Implements SELTERAMapper.IApplication.ShowInterface
        gMainForm.Show()
    End Sub

End Class
