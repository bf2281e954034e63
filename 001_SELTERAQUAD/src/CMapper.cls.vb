Imports System.Threading
Imports SELTERAMapper
Imports SELTERAMapperProxy

''' <summary>
''' Owns the viewer proxy. It starts the viewer on worker threads and shuts its process down on
''' Dispose. Show and OnDataChanged throw once disposed.
''' </summary>
Public Class CMapper : Implements IDisposable
    Private mbMapperWasShown As Boolean = False
    Private mMapperProxy As Proxy
    Private mobjApplication As SELTERAMapper.IApplication
    Public Const NO_LAYER As Short = -1
    ' Parameters for RunMapper_Task:
    Private mbBringMapperToFront As Boolean
    Private mhWndMainForm As Integer
    Private mnLayerTypeToSelect As Short
    Private msMapperItemIDToGetInfo As String
    Private ReadOnly mRunMapperLock As New Object

    Public Function GetFileLayer() As FileLayer
        Return mMapperProxy.GetFileLayer
    End Function

    Public Sub Show(BringMapperToFront As Boolean, Optional layerTypeToSelect As Short = NO_LAYER, Optional mapperItemIDToGetInfo As String = "")
        If disposedValue Then Throw New Exception("CMapper cannot be used after it has been disposed")
        If mMapperProxy Is Nothing Then
            Trace.WriteLine("CMapper.Show: creating mMapperProxy")
            mMapperProxy = New SELTERAMapperProxy.ProxyClass
        End If
        ' Read the handle here on the UI thread, because reading Control.Handle from the worker
        ' would be a cross-thread call.
        Dim hWndMainForm As Integer = gMainForm.Handle.ToInt32
        Trace.WriteLine("CMapper.Show: starting worker thread for RunMapper_Task")
        ' The viewer runs on its own STA thread so the main form stays responsive. Layer callbacks
        ' come back through gMainForm.Invoke.
        Dim myThread As New Thread(Sub()
                                       SyncLock mRunMapperLock
                                           ' RunMapper_Task reads these fields, because a thread start passes no arguments.
                                           mbBringMapperToFront = BringMapperToFront
                                           mhWndMainForm = hWndMainForm
                                           mnLayerTypeToSelect = layerTypeToSelect
                                           msMapperItemIDToGetInfo = mapperItemIDToGetInfo
                                           RunMapper_Task()
                                       End SyncLock
                                   End Sub)
        myThread.SetApartmentState(ApartmentState.STA)
        myThread.Start()
    End Sub

    Public Sub OnDataChanged()
        If disposedValue Then Throw New Exception("CMapper cannot be used after it has been disposed")
        ' There is nothing to refresh until the viewer has been started and shown at least once.
        If mMapperProxy Is Nothing Then Return
        If Not mbMapperWasShown Then Return
        Trace.WriteLine("CMapper.OnDataChanged: starting worker thread for OnDataChanged")
        Dim myThread As New Thread(Sub()
                                       Trace.WriteLine("CMapper.OnDataChanged: about to call mMapperProxy.OnDataChanged")
                                       Try
                                           mMapperProxy.OnDataChanged()
                                       Catch ex As Exception
                                           Trace.WriteLine("EXCEPTION when trying to OnDataChanged from CMapper.OnDataChanged." & vbNewLine & ex.ToString)
                                       End Try
                                   End Sub)
        myThread.SetApartmentState(ApartmentState.STA)
        myThread.Start()
    End Sub

    Public Sub New(objApplication As SELTERAMapper.IApplication)
        mobjApplication = objApplication
    End Sub

    Private Sub RunMapper_Task()
        Trace.WriteLine("CMapper.RunMapper_Task: about to mMapperProxy.Show(mobjApplication)")
        ' Set before Show so that Dispose still shuts the viewer down if Show fails or never
        ' returns.
        mbMapperWasShown = True
        Try
            mMapperProxy.Show(mobjApplication)
        Catch ex As Exception
            Trace.WriteLine("EXCEPTION when trying to Show from CMapper.RunMapper_Task." & vbNewLine & ex.ToString)
            Return
        End Try
        If mnLayerTypeToSelect <> NO_LAYER Then
            Try
                Trace.WriteLine("CMapper.RunMapper_Task: about to SelectLayer(" & TrimStr(mnLayerTypeToSelect) & ")")
                mMapperProxy.SelectLayer(mnLayerTypeToSelect, True)
            Catch ex As Exception
                Trace.WriteLine("EXCEPTION when trying to SelectLayer from CMapper.RunMapper_Task." & vbNewLine & ex.ToString)
            End Try
        End If

        Dim nBringWindowToFrontDelayMS As Integer
        ' A pause, 500 ms by default, gives the viewer time to open its window before it is
        ' activated.
        nBringWindowToFrontDelayMS = ReadWriteINIInteger("MapperQUAD", "BringWindowToFrontDelayMS", 500, "")
        Thread.Sleep(nBringWindowToFrontDelayMS)
        Dim hWnd As Integer
        ' Either bring the viewer forward or hand the foreground back to the main form.
        If mbBringMapperToFront Then
            Trace.WriteLine("CMapper.RunMapper_Task: about to WindowActivateAndRestore(mMapperProxy.hWnd)")
            Try
                hWnd = mMapperProxy.hWnd
            Catch ex As Exception
                Trace.WriteLine("EXCEPTION when trying to get mMapperProxy.hWnd from CMapper.RunMapper_Task." & vbNewLine & ex.ToString)
                Return
            End Try
        Else
            Trace.WriteLine("CMapper.RunMapper_Task: about to WindowActivateAndRestore(gMainForm.Handle.ToInt32)")
            hWnd = mhWndMainForm
        End If
        Try
            Trace.WriteLine("CMapper.RunMapper_Task: the hWnd is " & Hex(hWnd) & " (hex)")
            WindowActivateAndRestore(hWnd)
        Catch ex As Exception
            Trace.WriteLine("EXCEPTION when trying to WindowActivateAndRestore from CMapper.RunMapper_Task." & vbNewLine & ex.ToString)
            ' We don't rethrow IsWindow errors (like "Error in WindowActivateAndRestore: IsWindow(1ABDA) is false")
            ' One case is when the mMapperProxy has crashed, or when the Vector Layer crashes during startup.
            ' Another case: pretty sure I have also seen it in non-crash circumstances when the Mapper takes foreground at startup.
        End Try

        ' Item info is asked for only after activation, and only when both a layer and an item ID
        ' were given.
        If mnLayerTypeToSelect <> NO_LAYER And msMapperItemIDToGetInfo <> "" Then
            Try
                Trace.WriteLine("CMapper.RunMapper_Task: about to GetInfo(" & TrimStr(mnLayerTypeToSelect) & ", """ & msMapperItemIDToGetInfo & """)")
                mMapperProxy.GetInfo(mnLayerTypeToSelect, msMapperItemIDToGetInfo, True)
            Catch ex As Exception
                Trace.WriteLine("EXCEPTION when trying to GetInfo from CMapper.RunMapper_Task." & vbNewLine & ex.ToString)
                ' Don't rethrow an Error in Info errors (like "Error in Info: File object 'PF_EXPMODELELEMENT' not found:
                ' Lapsed-time tag 'SLT' not in use" when the SLT layer collapses to be hidden under a filebox)
            End Try
        End If
    End Sub

    Private Declare Auto Function PostMessage Lib "user32" Alias "PostMessage" (ByVal hwnd As Integer, ByVal message As UInt32, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    Private disposedValue As Boolean     ' for IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' dispose of the Mapper (before changing the currentproject data on the main form)
                If mbMapperWasShown AndAlso mMapperProxy IsNot Nothing Then
                    ' Zero means the handle could not be read. In that case neither the kill nor
                    ' WM_CLOSE is attempted.
                    Dim hWnd As Integer = 0
                    Try
                        hWnd = mMapperProxy.hWnd
                    Catch ex As Exception
                        ' This can occur if the mMapperProxy has crashed, or the Vector Layer crashed
                        ' on being activated (when it was open behind the main window). In any case
                        ' the Mapper window cannot be closed using PostMessage, but KillSELTERAMapperProxyProcess
                        ' may be able to end the SELTERAMapperProxy.exe process. In this case hWnd will be zero.
                        Trace.WriteLine("CMapper.Dispose: Exception when trying to get mMapperProxy.hWnd " & vbNewLine & ex.ToString)
                    End Try
                    ' ...close the mapper nicely using a Windows API, ... 
                    Dim bKilled As Boolean = False
                    ' Killing the process is tried first. WM_CLOSE is posted only when the kill
                    ' was switched off or did not happen.
                    KillSELTERAMapperProxyProcess(hWnd, bKilled)
                    Dim bWM_CLOSEOnShutdown As Boolean = ReadWriteINIBoolean("MapperQUAD", "WM_CLOSEOnShutdown", True, "")
                    If bWM_CLOSEOnShutdown AndAlso hWnd <> 0 AndAlso Not bKilled Then
                        Const WM_CLOSE As UInt32 = 16
                        Trace.WriteLine("CMapper.Dispose: about to PostMessage WM_CLOSE to the Mapper window")
                        Try
                            PostMessage(hWnd, WM_CLOSE, 0, 0)
                        Catch ex As Exception
                            Trace.WriteLine("CMapper.Dispose: Exception during PostMessage WM_CLOSE" & vbNewLine & ex.ToString)
                        End Try
                        ' ... and wait for that operation to finish (or fail)
                        Trace.WriteLine("CMapper.Dispose: start waiting")
                        ' The default is 20 steps of at least 2 ms each, so about 40 ms or more,
                        ' pumping messages while the viewer closes.
                        Dim nWaitSteps As Integer = ReadWriteINIInteger("MapperQUAD", "WM_CLOSE_WaitSteps", 20, "")
                        For I As Integer = 1 To nWaitSteps
                            Thread.Sleep(2)
                            Application.DoEvents()    ' Doing operations on separate threads gives reentrancy bugs, like being unable to set MainForm.enabled = False. DoEvents should get around that (and allow the mapper time to close)
                        Next I
                        Trace.WriteLine("CMapper.Dispose: finish waiting")
                    End If
                End If
            End If

            ' Actually dispose of the objects
            mMapperProxy = Nothing
            ' These fields are cleared even when disposing is False.
            mobjApplication = Nothing
            mbMapperWasShown = False
        End If
        ' Set on every call, so repeated calls do nothing.
        disposedValue = True
    End Sub

    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    ''' <summary>
    ''' Ends the viewer's process, found by its window handle. bKilled is True only when Kill
    ''' returned without error.
    ''' </summary>
    Private Sub KillSELTERAMapperProxyProcess(nMapperHWnd As Integer, ByRef bKilled As Boolean)
        bKilled = False
        Dim bKillProcessOnShutdown As Boolean = ReadWriteINIBoolean("MapperQUAD", "KillProcessOnShutdown", True, "")
        Dim sSELTERAMapperProxyExeName As String = ReadWriteINIString("MapperQUAD", "SELTERAMapperProxyExeName", "SELTERAMapperProxy", "")
        If bKillProcessOnShutdown AndAlso nMapperHWnd <> 0 Then
            Try
                Dim dwProcessId As Integer = 0
                Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: About to try to get iProcessID from nMapperHWnd " & Str(nMapperHWnd))
                GetWindowThreadProcessId(CType(nMapperHWnd, IntPtr), dwProcessId)
                Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: About to try to get myProcess from iProcessID " & Str(dwProcessId))
                ' GetProcessById throws if the process has already exited, and the Catch below
                ' absorbs it.
                Using myProcess As Process = Process.GetProcessById(dwProcessId)
                    If myProcess IsNot Nothing Then
                        Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: myProcess.ProcessName is " & myProcess.ProcessName)
                        ' Kill only when the window's process has the configured name, so a handle now
                        ' owned by another process is left alone.
                        If myProcess.ProcessName.Equals(sSELTERAMapperProxyExeName, StringComparison.OrdinalIgnoreCase) Then
                            Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: about to myProcess.Kill the SELTERAMapperProxy")
                            myProcess.Kill()
                            bKilled = True
                            Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: after myProcess.Kill. bKilled=True")
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' Can fail because nMapperHWnd is invalid (has been closed), 
                ' because GetWindowThreadProcessId failed,
                ' because myProcess.Kill failed.
                Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: Exception during myProcess.Kill " & vbNewLine & ex.ToString)
            End Try
        End If
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
