' Adapts data-file layers to the mapper's ILayer interface, with derived classes supplying the
' item operations through the protected MustOverride members. Derived classes opt in through the
' Can... and Hidden properties, which by default make a hidden layer that refuses every edit. Each
' interface call is run on gMainForm's thread through InvokeIfRequired. Editing calls first check
' the capability flags and then bIsQUADReadyForMapper, and return a resource warning instead of
' acting when either check fails. Warnings are built in a local string and copied to the ByRef
' argument only after the synchronous call returns.
Imports SELTERAMapper

Public MustInherit Class CMapperLayer
    Implements SELTERAMapper.ILayer

    Protected Sub New()
        ' Nothing to do.
    End Sub

    ''' <summary>
    ''' Implementations report problems through Warning, which the wrappers start as an empty string
    ''' and hand back to the mapper.
    ''' </summary>
    Protected MustOverride Sub Add(Geometry As SELTERAGeometry, ByRef Warning As String)
    Protected MustOverride Function Count() As Integer
    Protected MustOverride Function Delete(ID As String, ByRef Warning As String) As Boolean
    ''' <summary>
    ''' Implementations fill the supplied list and return a count, and ILayer_GetItems passes that
    ''' count on unchanged instead of the list's length.
    ''' </summary>
    Protected MustOverride Function GetItems(ByVal LayerItems As List(Of SELTERALayerItem), ByRef Warning As String) As Integer
    Protected MustOverride Function Item(ID As String, ByRef Warning As String) As SELTERALayerItem
    Protected MustOverride Sub ModifyGeometry(ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String)
    Protected MustOverride Function ShowItem(ID As String, ByRef Warning As String) As Boolean

    Private _GeometryType As gEnumLayerGeometryType
    Public Property GeometryType As gEnumLayerGeometryType Implements _ILayer.GeometryType
        Get
            Return _GeometryType
        End Get
        Set(value As gEnumLayerGeometryType)
            _GeometryType = value
        End Set
    End Property
    
    Private _LayerType As Short
    Public Property LayerType As Short Implements _ILayer.LayerType
        Get
            Return _LayerType
        End Get
        Set(value As Short)
            _LayerType = value
        End Set
    End Property
    
    Private _LayerName As String
    Public Property LayerName As String Implements _ILayer.Name
        Get
            Return _LayerName
        End Get
        Set(value As String)
            _LayerName = value
        End Set
    End Property
    
    ''' <summary>
    ''' With these defaults every Add, Delete, ModifyGeometry and ShowItem call is refused, so a
    ''' derived layer must override each capability it supports.
    ''' </summary>
    Public Overridable ReadOnly Property CanAdd As Boolean Implements _ILayer.CanAdd
      Get
        Return False
      End Get
    End Property

    Public Overridable ReadOnly Property CanShowItem As Boolean Implements _ILayer.CanShowItem
      Get
        Return False
      End Get
    End Property
    
    Public Overridable ReadOnly Property CanDelete As Boolean Implements _ILayer.CanDelete
      Get
        Return False
      End Get
    End Property
    
    Public Overridable ReadOnly Property CanModifyGeometry As Boolean Implements _ILayer.CanModifyGeometry
      Get
        Return False
      End Get
    End Property
    
    ''' <summary>
    ''' True by default, so a layer must also override Hidden before Count or GetItems report
    ''' anything but zero.
    ''' </summary>
    Public Overridable ReadOnly Property Hidden As Boolean Implements _ILayer.Hidden
      Get
        Return True
      End Get
    End Property
    
    Public Overridable ReadOnly Property ShowCount As Boolean Implements _ILayer.ShowCount
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Returns True on every call, whatever the layer's state.
    ''' </summary>
    Private Function ILayer_DataChanged() As Boolean Implements _ILayer.DataChanged
        Return True
    End Function
    
    Private Sub ILayer_Add(ByRef Geometry As SELTERAGeometry, ByRef Warning As String) Implements _ILayer.Add
        ' This is an InvokeRequired (by gMainForm) function.
        Dim sWarning As String = ""
        ' A ByRef parameter cannot be captured by a lambda, so the geometry is copied to a local
        ' first.
        Dim objGeometry As SELTERAGeometry = Geometry
        ' Or, not OrElse, evaluates both properties; if either check fails, resource warning 10700
        ' is returned without touching the main form.
        If Not CanAdd Or Hidden Then
            Warning = gRM.LoadResString(10700)
            Exit Sub
        End If
        ' On the UI thread, DynamicInvoke wraps the rethrown exception in a
        ' TargetInvocationException. From another thread, the exception comes back through
        ' gMainForm.Invoke.
        InvokeIfRequired(Sub()
                             Try
                                 ' When the form is not ready, Add is skipped and the readiness
                                 ' warning becomes the result.
                                 If bIsQUADReadyForMapper(sWarning) Then
                                     Add(objGeometry, sWarning)
                                 End If
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.Add(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        ' InvokeIfRequired is synchronous, so the lambda's write to sWarning is complete here.
        Warning = sWarning
    End Sub
        
    Private Function ILayer_Count() As Integer Implements _ILayer.Count
        ' This is an InvokeRequired (by gMainForm) function.
        Dim nCount As Integer
        InvokeIfRequired(Sub()
                            Try
                                ' A hidden layer reports zero without calling the derived Count.
                                If Not Hidden Then
                                  nCount = Count()
                                Else
                                  nCount = 0
                                End If
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.Count(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        Return nCount
    End Function
    
    Private Function ILayer_Delete(ID As String, ByRef Warning As String) As Boolean Implements _ILayer.Delete
        ' This is an InvokeRequired (by gMainForm) function.
        Dim bSuccess As Boolean
        Dim sWarning As String = ""
        ' This follows the same gate as ILayer_Add but returns False with resource warning 10701.
        If Not CanDelete Or Hidden Then
            Warning = gRM.LoadResString(10701)
            Return False
        End If
        InvokeIfRequired(Sub()
                             Try
                                 If bIsQUADReadyForMapper(sWarning) Then
                                     bSuccess = Delete(ID, sWarning)
                                 Else
                                     bSuccess = False
                                 End If
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.Delete(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        Warning = sWarning
        Return bSuccess
    End Function
        
    Private Function ILayer_GetItems(ByRef LayerItems As Array, ByRef Warning As String) As Integer Implements _ILayer.GetItems
        ' This is an InvokeRequired (by gMainForm) function.
        Dim nCount As Integer
        Dim sWarning As String = ""
        ' The derived GetItems fills this list, which is turned into a plain Array for the
        ' interface afterwards.
        Dim list As New List(Of SELTERALayerItem)
        InvokeIfRequired(Sub()
                             Try
                                 If Not Hidden Then
                                     nCount = GetItems(list, sWarning)
                                 Else
                                     nCount = 0
                                 End If
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.GetItems(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        Warning = sWarning
        ' For a hidden layer the list stays empty, so an empty array is returned with a count of
        ' zero.
        LayerItems = list.ToArray
        Return nCount
    End Function
        
    Private Function ILayer_Item(ID As String, ByRef Warning As String) As SELTERALayerItem Implements _ILayer.Item
        ' This is an InvokeRequired (by gMainForm) function.
        Dim sWarning As String = ""
        Dim data As SELTERAMapper.SELTERALayerItem = Nothing
        ' Item is not gated by Hidden, any capability flag or the readiness check, so it runs for
        ' hidden layers too.
        InvokeIfRequired(Sub()
                             Try
                                 data = Item(ID, sWarning)
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.Item(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        Warning = sWarning
        Return data
    End Function
    
    Private Sub ILayer_ModifyGeometry(ID As String, ByRef Geometry As SELTERAGeometry, ByRef Warning As String) Implements _ILayer.ModifyGeometry
        ' This is an InvokeRequired (by gMainForm) function.
        Dim sWarning As String = ""
        ' The local copy lets the lambda pass the geometry ByRef to ModifyGeometry, and the copy
        ' is written back to the caller afterwards.
        Dim objGeometry As SELTERAGeometry = Geometry
        If Not CanModifyGeometry Or Hidden Then
            Warning = gRM.LoadResString(10702)
            Exit Sub
        End If
        InvokeIfRequired(Sub()
                             Try
                                 If bIsQUADReadyForMapper(sWarning) Then
                                     ModifyGeometry(ID, objGeometry, sWarning)
                                 End If
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.ModifyGeometry(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        ' If the readiness check failed, the geometry written back is the unchanged input.
        Geometry = objGeometry
        Warning = sWarning
    End Sub
        
    Private Function ILayer_ShowItem(ID As String, ByRef Warning As String) As Boolean Implements _ILayer.ShowItem
        ' This is an InvokeRequired (by gMainForm) function.
        Dim bSuccess As Boolean
        Dim sWarning As String = ""
        ' This follows the same gate as the other edits but returns False with resource warning
        ' 10703.
        If Not CanShowItem Or Hidden Then
            Warning = gRM.LoadResString(10703)
            Return False
        End If
        InvokeIfRequired(Sub()
                             Try
                                 If bIsQUADReadyForMapper(sWarning) Then
                                     bSuccess = ShowItem(ID, sWarning)
                                 Else
                                     bSuccess = False
                                 End If
                             Catch ex As Exception
                                 Trace.TraceError("Error in CMapperLayer.ShowItem(" & Str(LayerType) & ") " & ex.ToString)
                                 Throw
                             End Try
                         End Sub)
        Warning = sWarning
        Return bSuccess
    End Function

    ''' <summary>
    ''' Fails with a distinct resource warning when no control on gMainForm has focus, when a popup
    ''' window is open, or when QUAD.IsCurrentControlInvalid returns True. On success sWarning is
    ''' cleared.
    ''' </summary>
    Private Function bIsQUADReadyForMapper(ByRef sWarning As String) As Boolean
        Dim cCurrentControl As Control
        ' Check the prerequisites common to many menu commands.
        cCurrentControl = FindFocussedControl(gMainForm)
        If cCurrentControl Is Nothing Then
            sWarning = gRM.LoadResString(10704)
            Return False
        End If
        If IsAPopupWindowOpen() Then
            sWarning = gRM.LoadResString(10705)
            Return False
        End If
        ' RestoreWindow runs before the last check, so it takes effect even when that check then
        ' fails.
        RestoreWindow(gMainForm.Handle)
        If QUAD.IsCurrentControlInvalid() Then
            sWarning = gRM.LoadResString(10706)
            Return False
        End If
        sWarning = ""
        Return True
    End Function

    ''' <summary>
    ''' Rounds to two decimals through CInt, which rounds halves to even: 0.375 gives 37.5, then 38,
    ''' then 0.38, while 0.125 gives 12.5, then 12, then 0.12. CInt throws OverflowException for
    ''' magnitudes above about 21474836.
    ''' </summary>
    Protected Shared Sub RoundVertexCoordinates(ByRef dX As Double, ByRef dY As Double)
        dX = CInt(dX * 100) / 100
        dY = CInt(dY * 100) / 100
    End Sub

    ''' <summary>
    ''' From another thread gMainForm.Invoke blocks until the delegate finishes; on the UI thread
    ''' the delegate is called directly. The callers pass Sub lambdas and ignore the returned value.
    ''' </summary>
    Private Function InvokeIfRequired(del As [Delegate]) As Object
        If gMainForm.InvokeRequired Then
            Return gMainForm.Invoke(del)
        End If
        Return del.DynamicInvoke(New Object() {})
    End Function
End Class
