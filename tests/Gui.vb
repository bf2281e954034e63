Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program as a user does, on a copy of the README example: the program sets its INI file
''' once per process, so every test that starts it shares this copy.
''' </summary>
Friend Module Gui

    Friend ReadOnly ExampleDir As String = CopyExample()

    Private Function CopyExample() As String
        Dim sSource As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "002_SELTERAQUAD", "example")
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "selteraquad-example-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        For Each sFile As String In Directory.GetFiles(sSource)
            File.Copy(sFile, Path.Combine(sDir, Path.GetFileName(sFile)))
        Next
        Environment.CurrentDirectory = sDir
        Return sDir
    End Function

    Friend Function ExamplePath(ByVal sName As String) As String
        Return Path.Combine(ExampleDir, sName)
    End Function

    ''' <summary>
    ''' A copy of the example data file, for a test that saves.
    ''' </summary>
    Friend Function CopyOfExample(ByVal sName As String) As String
        Dim sFile As String = ExamplePath(sName)
        File.Copy(ExamplePath("example.dat"), sFile, True)
        Return sFile
    End Function

    Friend Function VisibleButton(ByVal frm As Form, ByVal sTag As String) As Button
        Return FindControls(Of Button)(frm).Single(Function(b) b.Visible AndAlso CStr(b.Tag) = sTag)
    End Function

    Friend Function TextBoxWith(ByVal frm As Form, ByVal sText As String) As TextBox
        Return FindControls(Of TextBox)(frm).FirstOrDefault(Function(t) t.Text = sText)
    End Function

    ''' <summary>
    ''' Starts the program with the example INI and the given command-line arguments, and shows it.
    ''' </summary>
    Friend Function StartProgram(ParamArray args() As String) As frmMain
        Dim lst As New List(Of String) From {"/ini=" & ExamplePath("example.ini")}
        lst.AddRange(args)
        Dim frm As frmMain = Program.CreateMainForm(lst.ToArray())
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>
    ''' Closes the program without its save prompt, and waits for its mapper to follow.
    ''' </summary>
    Friend Sub CloseProgram(ByVal frm As frmMain)
        WithDialogs(Sub() frm.Close(), "No|OK", "No|OK", "No|OK")
        frm.Dispose()
        For i As Integer = 1 To 60
            If Not Application.OpenForms.Cast(Of Form).Any(Function(f) TypeOf f.Tag Is SELTERAMapperProxy.ProxyClass) Then Exit For
            Threading.Thread.Sleep(50)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Clicks (or double-clicks) the tree node with the given text, as the mouse does.
    ''' </summary>
    Friend Sub ClickNode(ByVal frm As Form, ByVal sText As String, Optional ByVal nClicks As Integer = 1)
        Dim tree As TreeView = FindControls(Of TreeView)(frm).Single()
        Dim node As TreeNode = AllNodes(tree.Nodes).First(Function(n) n.Text = sText)
        tree.SelectedNode = node
        GetType(TreeView).GetMethod(If(nClicks = 2, "OnNodeMouseDoubleClick", "OnNodeMouseClick"), BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tree, New Object() {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, nClicks, 0, 0)})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Clicks a control as the mouse does.
    ''' </summary>
    Friend Sub ClickControl(ByVal ctl As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, New Object() {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Presses a key on a control as the keyboard does, up to its KeyDown.
    ''' </summary>
    Friend Sub PressKey(ByVal ctl As Control, ByVal keyData As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, New Object() {New KeyEventArgs(keyData)})
    End Sub

    Friend Function AllNodes(ByVal nodes As TreeNodeCollection) As List(Of TreeNode)
        Dim lst As New List(Of TreeNode)
        For Each node As TreeNode In nodes
            lst.Add(node)
            lst.AddRange(AllNodes(node.Nodes))
        Next
        Return lst
    End Function

    Friend Function FindControl(Of T As Control)(ByVal parent As Control, ByVal sName As String) As T
        Return CType(parent.Controls.Find(sName, True).Single(), T)
    End Function

    ''' <summary>
    ''' Waits up to five seconds for a file that another process writes.
    ''' </summary>
    Friend Function WaitForFile(ByVal sPath As String) As Boolean
        For i As Integer = 1 To 50
            If File.Exists(sPath) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Friend Function FindControls(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim lst As New List(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then lst.Add(CType(c, T))
            lst.AddRange(FindControls(Of T)(c))
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Clicks the menu item whose text, without its "&amp;", is sText.
    ''' </summary>
    Friend Sub ClickMenu(ByVal frm As Form, ByVal sText As String)
        For Each strip As MenuStrip In FindControls(Of MenuStrip)(frm)
            For Each top As ToolStripMenuItem In strip.Items
                For Each item As ToolStripItem In top.DropDownItems
                    If item.Text IsNot Nothing AndAlso item.Text.Replace("&", "") = sText Then
                        item.PerformClick()
                        Return
                    End If
                Next
            Next
        Next
        Throw New ArgumentException("No menu item " & sText)
    End Sub

    ''' <summary>
    ''' Runs the action while answering, in turn, each dialog it opens: a message box by the first
    ''' button named in the answer ("No|OK" clicks No, or else OK), a file dialog by the path after
    ''' "file:", any other form by an Action(Of Form). Returns the dialogs' texts; a dialog with none
    ''' of the buttons is closed and noted.
    ''' </summary>
    Friend Function WithDialogs(ByVal action As Action, ParamArray answers() As Object) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each frm As Form In Application.OpenForms
                    If frm.Modal AndAlso frm.Visible AndAlso Not answered.Contains(frm) Then
                        timer.Stop()
                        Answer(frm, If(answered.Count < answers.Length, answers(answered.Count), "(no answer)"), texts)
                        answered.Add(frm)
                        timer.Start()
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return texts
    End Function

    Private Sub Answer(ByVal frm As Form, ByVal objAnswer As Object, ByVal texts As List(Of String))
        Dim field As FieldInfo = frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        texts.Add(If(field Is Nothing, frm.Text, CStr(field.GetValue(frm))))
        Dim sAnswer As String = TryCast(objAnswer, String)
        If sAnswer Is Nothing Then
            ' Run after this tick, so that dialogs the action opens are answered in turn.
            frm.BeginInvoke(CType(objAnswer, [Delegate]), frm)
        ElseIf sAnswer.StartsWith("file:") Then
            FindControls(Of ComboBox)(frm).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sAnswer.Substring(5)
            CType(frm.AcceptButton, Button).PerformClick()
        Else
            Dim buttons As List(Of Button) = FindControls(Of Button)(frm)
            For Each sButton As String In sAnswer.Split("|"c)
                For Each btn As Button In buttons
                    If btn.Text.Replace("&", "") = sButton Then
                        btn.PerformClick()
                        Return
                    End If
                Next
            Next
            texts.Add("No button " & sAnswer)
            buttons.First().PerformClick()
        End If
    End Sub

End Module
