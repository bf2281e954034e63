' Stand-in for the GIS mapper program, which is another program that cannot be had here. Its proxy
' opens a small window on a thread of its own that lists the application's layers and their items,
' lists them again when the data change, marks the selected layer and shows one item's details.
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

        ' The text the window shows: one line per layer, in the application's order, then its items.
        Public ReadOnly Property Lines As New List(Of String)
        Public Property SelectedLayerType As Short = -1
        Public Property InfoText As String = ""

        Public Sub Show(ByVal objApplication As IApplication) Implements Proxy.Show
            mApplication = objApplication
            If mForm Is Nothing Then
                Dim ready As New Threading.ManualResetEvent(False)
                Dim t As New Threading.Thread(
                    Sub()
                        mForm = New Form With {.Text = "Mapper - " & objApplication.DisplayName(), .Width = 500, .Height = 400}
                        mInfo = New Label With {.Dock = DockStyle.Bottom, .Height = 60}
                        mLayers = New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
                        mForm.Controls.Add(mLayers)
                        mForm.Controls.Add(mInfo)
                        mnHWnd = mForm.Handle.ToInt32()
                        AddHandler mForm.Shown, Sub() ready.Set()
                        Application.Run(mForm)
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
