' Stand-in for the GIS mapper program, which is another program that cannot be had here. Its proxy
' opens a small window on a thread of its own that lists the application's layers and their items,
' lists them again when told of a change or when a layer reports changed data (checked each second),
' marks the selected layer and shows one item's details. It closes once the program it serves has
' no window open but mappers.
Imports SELTERAMapper

Namespace SELTERAMapperProxy

    Public Interface Proxy
        Sub Show(ByVal objApplication As IApplication)
        Sub SelectLayer(ByVal nLayerType As Short, ByVal bShowLayer As Boolean)
        Sub GetInfo(ByVal nLayerType As Short, ByVal sID As String, ByVal bZoomTo As Boolean)
        Sub OnDataChanged()
        Function GetFileLayer() As FileLayer
        ReadOnly Property hWnd As Integer
    End Interface

    Public Class ProxyClass
        Implements Proxy

        Private mApplication As IApplication
        Private mForm As Form
        Private mLayers As ListBox
        Private mInfo As Label
        Private mnHWnd As Integer
        Private mnListing As Integer

        ' The application handed to Show, and the text the window shows: one line per layer, in the
        ' application's order, then its items.
        Public ReadOnly Property Application As IApplication
            Get
                Return mApplication
            End Get
        End Property
        Public ReadOnly Property Lines As New List(Of String)
        Public Property SelectedLayerType As Short = -1
        Public Property InfoText As String = ""

        Public Sub Show(ByVal objApplication As IApplication) Implements Proxy.Show
            mApplication = objApplication
            If mForm Is Nothing Then
                Dim ready As New Threading.ManualResetEvent(False)
                Dim t As New Threading.Thread(
                    Sub()
                        mForm = New Form With {.Text = "Mapper - " & objApplication.DisplayName(), .Width = 500, .Height = 400, .Tag = Me}
                        mInfo = New Label With {.Dock = DockStyle.Bottom, .Height = 60}
                        mLayers = New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
                        mForm.Controls.Add(mLayers)
                        mForm.Controls.Add(mInfo)
                        mnHWnd = mForm.Handle.ToInt32()
                        AddHandler mForm.Shown, Sub() ready.Set()
                        Dim timer As New Timer With {.Interval = 1000}
                        AddHandler timer.Tick, AddressOf Poll
                        timer.Start()
                        Windows.Forms.Application.Run(mForm)
                    End Sub)
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.IsBackground = True
                t.Start()
                ready.WaitOne()
            End If
            OnDataChanged()
        End Sub

        Public Sub OnDataChanged() Implements Proxy.OnDataChanged
            Dim names As Array = Nothing, types As Array = Nothing
            mApplication.GetLayerNames(names, types)
            Dim newLines As New List(Of String)
            For i As Integer = 0 To names.Length - 1
                Dim nType As Short = CShort(types.GetValue(i))
                newLines.Add(If(nType = SelectedLayerType, "> ", "") & CStr(names.GetValue(i)) & " (layer " & nType & ")")
                Dim items As Array = Nothing, sWarning As String = ""
                mApplication.GetLayer(nType).GetItems(items, sWarning)
                For Each it As SELTERALayerItem In items
                    newLines.Add("    " & ItemText(it))
                Next
                If sWarning <> "" Then newLines.Add("    " & sWarning)
            Next
            SyncLock Lines
                Lines.Clear()
                Lines.AddRange(newLines)
            End SyncLock
            mForm.Invoke(Sub()
                             mLayers.Items.Clear()
                             mLayers.Items.AddRange(newLines.ToArray())
                         End Sub)
        End Sub

        Private Sub Poll(ByVal sender As Object, ByVal e As EventArgs)
            If Windows.Forms.Application.OpenForms.Cast(Of Form).All(Function(f) TypeOf f.Tag Is ProxyClass) Then
                CType(sender, Timer).Stop()
                mForm.Close()
                Return
            End If
            Dim names As Array = Nothing, types As Array = Nothing
            mApplication.GetLayerNames(names, types)
            For Each nType As Short In types
                If mApplication.GetLayer(nType).DataChanged() Then
                    ' Listing waits for the program's own thread, so it runs on another one, one at a time.
                    If Threading.Interlocked.Exchange(mnListing, 1) = 0 Then
                        Threading.ThreadPool.QueueUserWorkItem(
                            Sub()
                                Try
                                    OnDataChanged()
                                Finally
                                    mnListing = 0
                                End Try
                            End Sub)
                    End If
                    Return
                End If
            Next
        End Sub

        Private Shared Function ItemText(ByVal it As SELTERALayerItem) As String
            Dim s As String = it.ID & " " & it.Name
            If it.Geometry.Points IsNot Nothing Then
                For Each pt As SELTERAPoint In it.Geometry.Points
                    s &= " (" & pt.X & ", " & pt.Y & ")"
                Next
            End If
            Return s
        End Function

        Public Sub SelectLayer(ByVal nLayerType As Short, ByVal bShowLayer As Boolean) Implements Proxy.SelectLayer
            SelectedLayerType = nLayerType
            OnDataChanged()
        End Sub

        Public Sub GetInfo(ByVal nLayerType As Short, ByVal sID As String, ByVal bZoomTo As Boolean) Implements Proxy.GetInfo
            Dim sWarning As String = ""
            Dim it As SELTERALayerItem = mApplication.GetLayer(nLayerType).Item(sID, sWarning)
            InfoText = If(sWarning <> "", sWarning, ItemText(it))
            mForm.Invoke(Sub() mInfo.Text = InfoText)
        End Sub

        Public Function GetFileLayer() As FileLayer Implements Proxy.GetFileLayer
            Return New FileLayer
        End Function

        Public ReadOnly Property hWnd As Integer Implements Proxy.hWnd
            Get
                Return mnHWnd
            End Get
        End Property

    End Class

End Namespace
