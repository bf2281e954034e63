' Stand-in for the GIS mapper program, which is another program that cannot be had here. Its proxy
' opens a small window on the program's own thread that lists the application's layers and their
' items, lists them again when told of a change or when a layer reports changed data (checked each
' second), marks the selected layer and shows one item's details. Its command box lets its user
' edit the layers as the mapper's user does: add, move, del and show. It closes once the program it
' serves has no window open but mappers.
Imports System.Globalization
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
        Private mCommand As TextBox
        Private mUIThread As Threading.Thread
        Private mnHWnd As Integer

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
                ' The window is made on the thread of the program's own windows, so that it and its
                ' calls into the program's layers run there. Under Mono InvokeRequired says False on
                ' other threads too, so Invoke would run here: BeginInvoke always posts.
                Dim owner As Form = Windows.Forms.Application.OpenForms.Cast(Of Form).First(Function(f) Not TypeOf f.Tag Is ProxyClass)
                owner.EndInvoke(owner.BeginInvoke(New Action(
                    Sub()
                        mUIThread = Threading.Thread.CurrentThread
                        mForm = New Form With {.Text = "Mapper - " & objApplication.DisplayName(), .Width = 500, .Height = 400, .Tag = Me,
                            .StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(owner.Right, owner.Top)}
                        mInfo = New Label With {.Dock = DockStyle.Bottom, .Height = 60}
                        mLayers = New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
                        mCommand = New TextBox With {.Dock = DockStyle.Top}
                        AddHandler mCommand.KeyDown, AddressOf CommandKeyDown
                        mForm.Controls.Add(mLayers)
                        mForm.Controls.Add(mCommand)
                        mForm.Controls.Add(mInfo)
                        mnHWnd = mForm.Handle.ToInt32()
                        Dim timer As New Timer With {.Interval = 1000}
                        AddHandler timer.Tick, AddressOf Poll
                        timer.Start()
                        mForm.Show()
                    End Sub)))
            End If
            OnDataChanged()
        End Sub

        ' Runs the call on the thread of the program's windows.
        Private Sub OnProgramThread(ByVal action As Action)
            If Threading.Thread.CurrentThread Is mUIThread Then
                action()
            Else
                mForm.EndInvoke(mForm.BeginInvoke(action))
            End If
        End Sub

        Public Sub OnDataChanged() Implements Proxy.OnDataChanged
            OnProgramThread(AddressOf ListLayers)
        End Sub

        Private Sub ListLayers()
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
            ' The selected line stays selected.
            Dim nSelected As Integer = mLayers.SelectedIndex
            mLayers.Items.Clear()
            mLayers.Items.AddRange(newLines.ToArray())
            If nSelected < mLayers.Items.Count Then mLayers.SelectedIndex = nSelected
        End Sub

        ' Enter runs the command line: add LAYER X Y [X2 Y2], move LAYER ID X Y [X2 Y2], del LAYER ID or
        ' show LAYER ID (the rest of the line), LAYER being a layer type. The layer's warning, or OK,
        ' is shown below the list.
        Private Sub CommandKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode <> Keys.Enter Then Return
            e.SuppressKeyPress = True
            Dim parts() As String = mCommand.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sWarning As String = ""
            Try
                Dim layer As _ILayer = mApplication.GetLayer(Short.Parse(parts(1)))
                Select Case LCase(parts(0))
                    Case "add" : layer.Add(Geometry(parts, 2), sWarning)
                    Case "move" : layer.ModifyGeometry(parts(2), Geometry(parts, 3), sWarning)
                    Case "del" : layer.Delete(String.Join(" ", parts.Skip(2)), sWarning)
                    Case "show" : layer.ShowItem(String.Join(" ", parts.Skip(2)), sWarning)
                    Case Else : sWarning = "Unknown command " & parts(0)
                End Select
            Catch ex As Exception
                sWarning = ex.Message
            End Try
            InfoText = If(sWarning <> "", sWarning, "OK: " & mCommand.Text)
            mInfo.Text = InfoText
            ListLayers()
        End Sub

        ' A point from the numbers from parts(n) on, or with a second corner a rectangle.
        Private Shared Function Geometry(ByVal parts() As String, ByVal n As Integer) As SELTERAGeometry
            Dim pts As New List(Of SELTERAPoint)
            For i As Integer = n To parts.Length - 2 Step 2
                pts.Add(New SELTERAPoint With {.X = Double.Parse(parts(i), CultureInfo.InvariantCulture), .Y = Double.Parse(parts(i + 1), CultureInfo.InvariantCulture)})
            Next
            Return New SELTERAGeometry With {.NumPoints = pts.Count, .Points = pts.ToArray()}
        End Function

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
                    ListLayers()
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
            OnProgramThread(
                Sub()
                    Dim sWarning As String = ""
                    Dim it As SELTERALayerItem = mApplication.GetLayer(nLayerType).Item(sID, sWarning)
                    InfoText = If(sWarning <> "", sWarning, ItemText(it))
                    mInfo.Text = InfoText
                End Sub)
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
