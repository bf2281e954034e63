' Describes menus as data that an XmlSerializer can load or save, and turns them into Windows
' Forms menu controls. Menu.ToolStripMenuItem builds a drop-down and fills it with each MenuItem's
' control. It also hooks DropDownOpening so that every item's enabled state is worked out again
' each time the menu opens. MenuItem creates its control lazily and sends clicks to the OnClick
' that each subclass supplies. Whether an item is enabled comes from its Excel and Surfer
' requirements, followed by a hook that subclasses can override.
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Drawing

Public Class Menu
    ''' <summary>
    ''' Each XmlArrayItem names a concrete MenuItem subclass the serializer accepts in this list; a
    ''' subclass missing from this set cannot be read or written through MenuItems.
    ''' </summary>
    <XmlArrayItem(GetType(CommandLineMenuItem)), _
    XmlArrayItem(GetType(FileAssociationMenuItem)), _
    XmlArrayItem(GetType(HelpAboutMenuItem)), _
    XmlArrayItem(GetType(SeparatorMenuItem)), _
    XmlArrayItem(GetType(FileNewMenuItem)), _
    XmlArrayItem(GetType(FileOpenMenuItem)), _
    XmlArrayItem(GetType(FileSaveMenuItem)), _
    XmlArrayItem(GetType(FileSaveAsMenuItem)), _
    XmlArrayItem(GetType(PreferencesMenuItem)), _
    XmlArrayItem(GetType(FileExitMenuItem)), _
    XmlArrayItem(GetType(ViewFileMenuItem)), _
    XmlArrayItem(GetType(MapperMenuItem)), _
    XmlArrayItem(GetType(RecentlyUsedFilesMenuItem))> _
    Public Property MenuItems() As List(Of MenuItem)
        Get
            Return mMenuItems
        End Get
        Set(ByVal Value As List(Of MenuItem))
            mMenuItems = Value
        End Set
    End Property

    Private mMenuItems As List(Of MenuItem)
    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal Value As String)
            mText = Value
        End Set
    End Property
    Private mText As String
    Public Property Type() As MenuType
        Get
            Return mType
        End Get
        Set(ByVal value As MenuType)
            mType = value
        End Set
    End Property
    Private mType As MenuType
    Public Enum MenuType
        General
        File
        Help
    End Enum

    ''' <summary>
    ''' Starting with an empty list lets Add and ToolStripMenuItem run on a new Menu without a null
    ''' check.
    ''' </summary>
    Public Sub New()
        MenuItems = New List(Of MenuItem)
    End Sub

    ' Enables or disables each menu item when the menu is about to open.
    Protected Overridable Sub GreyOutDisabledMenuOptions(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs on DropDownOpening, so availability reflects conditions when the user opens the
        ' menu, not when the control was built.
        For Each menu_item As MenuItem In MenuItems
            ' An item is disabled when a program it requires is missing,
            ' or when the item itself reports that it should be disabled.
            menu_item.ToolStripItem().Enabled = (Not (menu_item.ShouldBeDisabled()))
        Next
    End Sub

    Public Sub Add(ByVal newMenuItem As MenuItem)
        MenuItems.Add(newMenuItem)
    End Sub

    Private menuControl As ToolStripMenuItem
    ''' <summary>
    ''' Each call creates a new menu control, but the items hand back their cached controls, so
    ''' every build reuses the same item objects.
    ''' </summary>
    Public Function ToolStripMenuItem() As ToolStripMenuItem
        menuControl = New ToolStripMenuItem

        ' A Nothing Text gives File and Help menus a translated default caption, while a General
        ' menu must supply its own or this throws; an empty string is not Nothing and is used as
        ' the caption.
        If (Text Is Nothing) Then
            Select Case (Type)
                Case Menu.MenuType.File
                    menuControl.Text = Translations.gRM().LoadResString(900)
                Case Menu.MenuType.Help
                    menuControl.Text = Translations.gRM().LoadResString(903)
                Case Else
                    Throw New Exception("Menus with General type must have a text property.")
            End Select
        Else
            menuControl.Text = Text
        End If


        menuControl.Size = New Size(37, 20)

        For Each item As MenuItem In MenuItems
            menuControl.DropDownItems.Add(item.ToolStripItem())
        Next


        ' The handler is attached to each newly built control, so every build re-evaluates its
        ' items on opening.
        AddHandler menuControl.DropDownOpening, AddressOf GreyOutDisabledMenuOptions

        Return menuControl
    End Function
End Class

Public MustInherit Class MenuItem
    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal Value As String)
            mText = Value
        End Set
    End Property
    Private mText As String

    Public Property ShortcutKeys() As Keys
        Get
            Return mShortcutKeys
        End Get
        Set(ByVal Value As Keys)
            mShortcutKeys = Value
        End Set
    End Property
    Private mShortcutKeys As Keys

    Public Property ShowShortcutKeys() As Boolean
        Get
            Return mShowShortcutKeys
        End Get
        Set(ByVal Value As Boolean)
            mShowShortcutKeys = Value
        End Set
    End Property
    Private mShowShortcutKeys As Boolean = True

    Public Property RequiresExcel() As Boolean
        Get
            Return mRequiresExcel
        End Get
        Set(ByVal Value As Boolean)
            mRequiresExcel = Value
        End Set
    End Property
    Private mRequiresExcel As Boolean = False


    Public Property RequiresSurfer() As Boolean
        Get
            Return mRequiresSurfer
        End Get
        Set(ByVal Value As Boolean)
            mRequiresSurfer = Value
        End Set
    End Property
    Private mRequiresSurfer As Boolean = False

    Public Overridable Function ToolStripItem() As ToolStripItem
        ' The control is built once and cached, so later changes to Text or shortcut properties do
        ' not reach it, and the Click handler is attached only once.
        If (mToolStripItem Is Nothing) Then
            Dim newItem As ToolStripMenuItem = New ToolStripMenuItem()
            newItem.Text = Me.Text
            newItem.Size = New Size(123, 22)
            newItem.ShortcutKeys = Me.ShortcutKeys
            newItem.ShowShortcutKeys = Me.ShowShortcutKeys
            AddHandler newItem.Click, AddressOf OnClick
            mToolStripItem = newItem
        End If
        Return mToolStripItem
    End Function
    Private mToolStripItem As ToolStripMenuItem

    ''' <summary>
    ''' The Excel and Surfer checks come first; for example, with RequiresExcel True and
    ''' bExcelInstalled() False the result is True without consulting OnShouldBeDisabled.
    ''' </summary>
    Public Function ShouldBeDisabled() As Boolean
        If (Me.RequiresExcel) Then
            If (Not bExcelInstalled()) Then
                Return True
            End If
        End If

        If (Me.RequiresSurfer) Then
            If (Not bSurferInstalled()) Then
                Return True
            End If
        End If

        Return Me.OnShouldBeDisabled()
    End Function

    ''' <summary>
    ''' Subclasses override this for their own disabling conditions; the default leaves the item
    ''' enabled.
    ''' </summary>
    Public Overridable Function OnShouldBeDisabled() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Each concrete item performs its action here, reached through the Click handler attached in
    ''' ToolStripItem.
    ''' </summary>
    Protected MustOverride Sub OnClick(ByVal sender As Object, ByVal e As EventArgs)

End Class


Public Class SeparatorMenuItem : Inherits MenuItem
    ''' <summary>
    ''' Because ToolStripItem is overridden to return this separator, no Click handler is attached
    ''' and Text and shortcut settings have no effect.
    ''' </summary>
    Private mToolStripSeparator As ToolStripSeparator = New ToolStripSeparator()

    Protected Overrides Sub OnClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        '/ no click event for separators
    End Sub

    Public Overrides Function ToolStripItem() As System.Windows.Forms.ToolStripItem
        Return mToolStripSeparator
    End Function
End Class

''' <summary>
''' A named collection of menus, adding no members to List(Of Menu).
''' </summary>
Public Class Menus
    Inherits List(Of Menu)

End Class
