''' <summary>
''' Drives the external Mapper through a proxy object that is created lazily on the first Show. Show
''' and OnDataChanged each hand their work to a new STA thread so the caller never waits. Show's
''' threads copy their arguments into shared fields and run RunMapper_Task under mShowLock, one
''' request at a time. RunMapper_Task sets mbMapperWasShown, which gates both OnDataChanged and the
''' shutdown work in Dispose. Dispose first tries to kill the proxy process found from its window
''' handle and, if that did not happen, posts WM_CLOSE and pumps messages briefly; after Dispose,
''' Show and OnDataChanged throw.
''' </summary>
Public Class CMapper : Implements IDisposable

    ''' <summary>
    ''' Set at the start of each RunMapper_Task, even if the proxy's Show then fails, so Dispose
    ''' still attempts to kill or close the Mapper afterwards.
    ''' </summary>
    Private mbMapperWasShown As Boolean = False

    Private mMapperProxy As SELTERAMapperProxy.Proxy

    Private mobjApplication As SELTERAMapper.IApplication
    Private mbBringMapperToFront As Boolean    ' Bring Mapper to front if True, or QUAD if False
    Private mhWndMainForm As Integer
    ''' <summary>
    ''' Holds NO_LAYER when no layer should be selected; together with msMapperItemIDToGetInfo it
    ''' also decides whether GetInfo runs.
    ''' </summary>
    Private mnLayerTypeToSelect As Short
    Private msMapperItemIDToGetInfo As String
    Private ReadOnly mShowLock As New Object

    ''' <summary>
    ''' Sentinel default for layerTypeToSelect; with it, RunMapper_Task skips both SelectLayer and
    ''' GetInfo.
    ''' </summary>
    Public Const NO_LAYER As Short = -1

    Public Function GetFileLayer() As SELTERAMapper.FileLayer
        Return mMapperProxy.GetFileLayer
    End Function

    Public Sub Show(ByVal BringMapperToFront As Boolean, Optional ByVal layerTypeToSelect As Short = NO_LAYER, Optional ByVal mapperItemIDToGetInfo As String = "")
        If disposedValue Then Throw New Exception("CMapper cannot be used after it has been disposed")

        ' The proxy is created on the calling thread and then shared by every worker thread
        ' started by Show and OnDataChanged.
        If mMapperProxy Is Nothing Then
            Trace.WriteLine("CMapper.Show: creating mMapperProxy")

            ' Create a new instance of the MapperProxy class in the SELTERAMapperProxy dll
            mMapperProxy = New SELTERAMapperProxy.ProxyClass
        End If

        ' Capture several parameters for the thread
        ' The handle is read here, on the calling thread, because reading a form's Handle from the
        ' worker thread would be a cross-thread call. Each worker copies its own values into the
        ' fields while holding mShowLock, so requests run one at a time.
        Dim hWndMainForm As Integer = Globals.gMainForm.Handle.ToInt32

        Trace.WriteLine("CMapper.Show: starting worker thread for RunMapper_Task")
        ' Show returns as soon as the thread starts; a second Show arriving mid-run has its thread
        ' block on mShowLock and only then overwrite the fields, so the running task keeps its own
        ' values.
        Dim t As New System.Threading.Thread(
            Sub()
                SyncLock mShowLock
                    mbBringMapperToFront = BringMapperToFront
                    mhWndMainForm = hWndMainForm
                    mnLayerTypeToSelect = layerTypeToSelect
                    msMapperItemIDToGetInfo = mapperItemIDToGetInfo
                    RunMapper_Task()
                End SyncLock
            End Sub
        )
        ' SetApartmentState only takes effect before Start, and every proxy call for this request
        ' is made on this thread.
        t.SetApartmentState(System.Threading.ApartmentState.STA)
        t.Start()

    End Sub

    Public Sub OnDataChanged()
        If disposedValue Then Throw New Exception("CMapper cannot be used after it has been disposed")

        If mMapperProxy IsNot Nothing Then
            ' the MapperProxy might not have been invoked yet
            If mbMapperWasShown Then
                Trace.WriteLine("CMapper.OnDataChanged: starting worker thread for OnDataChanged")
                ' This thread does not take mShowLock, so a data-change notice can reach the proxy
                ' while a Show request is still running.
                Dim t As New System.Threading.Thread(
                    Sub()
                        Trace.WriteLine("CMapper.OnDataChanged: about to call mMapperProxy.OnDataChanged")
                        Try
                            mMapperProxy.OnDataChanged()
                        Catch ex As Exception
                            Trace.WriteLine("EXCEPTION when trying to OnDataChanged from CMapper.OnDataChanged." & System.Environment.NewLine & ex.ToString)
                        End Try
                    End Sub
                )
                t.SetApartmentState(System.Threading.ApartmentState.STA)
                t.Start()
            End If
        End If
    End Sub

    Public Sub New(ByVal objApplication As SELTERAMapper.IApplication)
        mobjApplication = objApplication
    End Sub

    Private Sub RunMapper_Task()
        ' The Mapper can cope with no project open, but if a new layer is required to be selected for display (in which case the project will be loaded),
        ' then it needs to know the name of the QUAD .ini file
        Trace.WriteLine("CMapper.RunMapper_Task: about to mMapperProxy.Show(mobjApplication)")
        mbMapperWasShown = True
        ' If Show fails the request stops here: no layer is selected, no window is activated and
        ' GetInfo is not called.
        Try
            mMapperProxy.Show(mobjApplication)
        Catch ex As Exception
            Trace.WriteLine("EXCEPTION when trying to Show from CMapper.RunMapper_Task." & System.Environment.NewLine & ex.ToString)
            Exit Sub
        End Try

        If mnLayerTypeToSelect <> NO_LAYER Then
            Try
                Trace.WriteLine("CMapper.RunMapper_Task: about to SelectLayer(" & TrimStr(mnLayerTypeToSelect) & ")")
                mMapperProxy.SelectLayer(mnLayerTypeToSelect, True)
            Catch ex As Exception
                Trace.WriteLine("EXCEPTION when trying to SelectLayer from CMapper.RunMapper_Task." & System.Environment.NewLine & ex.ToString)
            End Try
        End If

        ' The pause is read from MapperQUAD BringWindowToFrontDelayMS; with the default of 500 the
        ' thread waits half a second after Show and SelectLayer before activating a window.
        System.Threading.Thread.Sleep(ReadWriteINIInteger("MapperQUAD", "BringWindowToFrontDelayMS", 500))

        Dim hWnd As Integer
        If mbBringMapperToFront Then
            ' Mapper taskbar button needs to come to the front.
            Trace.WriteLine("CMapper.RunMapper_Task: about to WindowActivateAndRestore(mMapperProxy.hWnd)")
            Try
                hWnd = mMapperProxy.hWnd
            Catch ex As Exception
                Trace.WriteLine("EXCEPTION when trying to get mMapperProxy.hWnd from CMapper.RunMapper_Task." & System.Environment.NewLine & ex.ToString)
                ' Without a Mapper handle there is nothing to activate, and the GetInfo step below
                ' is skipped as well.
                Exit Sub
            End Try
        Else
            ' QUAD taskbar button needs to come to the front
            Trace.WriteLine("CMapper.RunMapper_Task: about to WindowActivateAndRestore(Globals.gMainForm.Handle.ToInt32)")
            hWnd = mhWndMainForm
        End If

        Try
            Trace.WriteLine("CMapper.RunMapper_Task: the hWnd is " & Hex(hWnd) & " (hex)")
            WindowActivateAndRestore(hWnd)
        Catch ex As Exception
            Trace.WriteLine("EXCEPTION when trying to WindowActivateAndRestore from CMapper.RunMapper_Task." & System.Environment.NewLine & ex.ToString)
        End Try

        ' GetInfo needs both a layer type other than NO_LAYER and a non-empty item ID, and it runs
        ' only after the window activation step.
        If mnLayerTypeToSelect <> NO_LAYER And msMapperItemIDToGetInfo <> "" Then
            Try
                Trace.WriteLine("CMapper.RunMapper_Task: about to GetInfo(" & TrimStr(mnLayerTypeToSelect) & ", """ & msMapperItemIDToGetInfo & """)")
                mMapperProxy.GetInfo(mnLayerTypeToSelect, msMapperItemIDToGetInfo, True)
            Catch ex As Exception
                Trace.WriteLine("EXCEPTION when trying to GetInfo from CMapper.RunMapper_Task." & System.Environment.NewLine & ex.ToString)
            End Try
        End If

    End Sub

#Region " IDisposable Support"

    <System.Runtime.InteropServices.DllImport("user32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Private Shared Function PostMessage(ByVal hwnd As Integer, ByVal message As UInt32, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", setlastError:=True)> Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second call skips all of this because disposedValue is set at the end whatever
        ' happens.
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                If mbMapperWasShown Then
                    If mMapperProxy IsNot Nothing Then

                        ' get the hWnd of the MapperProxy before returning Nothing for it below
                        Dim nMapperHWnd As Integer = 0
                        ' A failed lookup leaves nMapperHWnd at 0, which disables both the kill
                        ' and the WM_CLOSE paths below.
                        Try
                            nMapperHWnd = mMapperProxy.hWnd
                        Catch ex As Exception
                            Trace.WriteLine("CMapper.Dispose: Exception when trying to get mMapperProxy.hWnd " & System.Environment.NewLine & ex.ToString)
                        End Try

                        Dim mapperProxyProcessWasKilled As Boolean = False
                        KillSELTERAMapperProxyProcess(nMapperHWnd, bKilled:=mapperProxyProcessWasKilled)

                        ' WM_CLOSE is the fallback for when no kill happened and a handle is
                        ' known; WM_CLOSEOnShutdown defaults to True.
                        If ReadWriteINIBoolean("MapperQUAD", "WM_CLOSEOnShutdown", True) _
                        And nMapperHWnd <> 0 _
                        And mapperProxyProcessWasKilled = False Then
                            Trace.WriteLine("CMapper.Dispose: about to PostMessage WM_CLOSE to the Mapper window")
                            Try
                                ' PostMessage only queues the message and returns at once, so the
                                ' loop below gives the Mapper time to react.
                                PostMessage(nMapperHWnd, &H10, 0, 0) '  WM_CLOSE
                            Catch ex As Exception
                                Trace.WriteLine("CMapper.Dispose: Exception during PostMessage WM_CLOSE" & System.Environment.NewLine & ex.ToString)
                            End Try

                            Trace.WriteLine("CMapper.Dispose: start waiting")
                            ' Each step sleeps 2 ms and then processes pending messages; the
                            ' default 20 steps add about 40 ms of sleeping plus message handling
                            ' time.
                            For ix As Integer = 1 To ReadWriteINIInteger("MapperQUAD", "WM_CLOSE_WaitSteps", 20)
                                System.Threading.Thread.Sleep(2)
                                System.Windows.Forms.Application.DoEvents()
                            Next
                            Trace.WriteLine("CMapper.Dispose: finish waiting")
                        End If
                    End If
                End If
            End If

            ' release references to unmanaged resources.
            mMapperProxy = Nothing
            ' References are dropped whether disposing is True or False, and only on the first
            ' call.
            mobjApplication = Nothing
            mbMapperWasShown = False

        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Finds the process that owns the Mapper window and kills it only if its name matches the
    ''' configured proxy executable name ignoring case; for example, a process named
    ''' selteramapperproxy matches the default SELTERAMapperProxy. bKilled reports the outcome to
    ''' Dispose, which posts WM_CLOSE only when it stays False.
    ''' </summary>
    Private Sub KillSELTERAMapperProxyProcess(ByVal nMapperHWnd As Integer, ByRef bKilled As Boolean)

        bKilled = False

        Dim bKillProcessOnShutdown As Boolean = ReadWriteINIBoolean("MapperQUAD", "KillProcessOnShutdown", True)
        Dim sProcessName As String = ReadWriteINIString("MapperQUAD", "SELTERAMapperProxyExeName", "SELTERAMapperProxy")
        If bKillProcessOnShutdown = True And nMapperHWnd <> 0 Then
            Try
                Dim nProcessID As Integer = 0

                Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: About to try to get iProcessID from nMapperHWnd " & Str(nMapperHWnd))
                ' The process ID comes back through the ByRef argument; the function's return
                ' value, a thread ID, is not used.
                GetWindowThreadProcessId(nMapperHWnd, nProcessID)

                Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: About to try to get myProcess from iProcessID " & Str(nProcessID))
                ' GetProcessById throws when no process has that ID; the Catch below logs it and
                ' bKilled stays False.
                Using myProcess As Process = Process.GetProcessById(nProcessID)

                    If Not myProcess Is Nothing Then
                        Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: myProcess.ProcessName is " & myProcess.ProcessName)

                        If myProcess.ProcessName.Equals(sProcessName, StringComparison.OrdinalIgnoreCase) Then
                            Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: about to myProcess.Kill the SELTERAMapperProxy")
                            myProcess.Kill()
                            bKilled = True
                            Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: after myProcess.Kill. bKilled=True")
                        End If
                    End If
                End Using
            Catch ex As Exception
                Trace.WriteLine("CMapper.KillSELTERAMapperProxyProcess: Exception during myProcess.Kill " & System.Environment.NewLine & ex.ToString)
            End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
