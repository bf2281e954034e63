''' <summary>
''' Base for custom upgrade steps that CUpgrader runs after its generic copy; SetUpgradeableFormat
''' stores the format object whose messages subclasses use.
''' </summary>
Public MustInherit Class CAbstractCustomUpgradeLogic
    Protected Friend mobjUpgradeableFormat As CUpgradeableFormat
    Public MustOverride Sub ApplyLogic(oldFile As CDataFileContents, newFile As CDataFileContents, bSilent As Boolean, ByRef bSuccess As Boolean)
    Friend Sub SetUpgradeableFormat(objUpgradeableFormat As CUpgradeableFormat)
        Me.mobjUpgradeableFormat = objUpgradeableFormat
    End Sub
End Class
