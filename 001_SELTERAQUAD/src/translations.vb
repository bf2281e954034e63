Imports System.Runtime.InteropServices

Friend Module Translations

  Private bFirstTime As Boolean
  Dim msgResourceManager As brivoVia.ResourceManager

  Public Function gRM() As brivoVia.ResourceManager
    ' Failure of this function is not expected, and if it does occur, it is a catastrophic error
    ' Return the resource manager. First time through, initialise it.

    On Error GoTo FatalError

    ' bFirstTime becomes True only after the resource manager has been obtained, so the setup
    ' runs once.
    If Not bFirstTime Then
      Generic.InitialiseAppProperties("", "")  'Initialise some basic info
      Dim oClassFactoryGUID As New System.Guid("1F7D5E60-9920-11D4-8DC6-006008702FE3")
      Dim oObject As brivoVia.FactoryMethods
      ' Creates the resource factory through COM by its class ID.
      oObject = System.Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(oClassFactoryGUID))
      msgResourceManager = oObject.GetResourceManagerUseINI("QUADRes", "", -1, "")

      If msgResourceManager Is Nothing Then
        InternalError("Could not create resource manager. Will not be able to load resouces. " & _
            "Program stopping")
      End If
      bFirstTime = True
    End If

    gRM = msgResourceManager
    Exit Function

    'Error handling
FatalError:
    ' Any error during setup shows the details and then ends the whole program.
    MsgBox("Error when reading resource DLL. Program stopping." & vbCrLf & _
            Err.Number & ", " & Err.Description & vbCrLf & "Translations.gRM", MsgBoxStyle.OkOnly, Nothing)
    End

  End Function

End Module
