Public MustInherit Class CAbstractCustomUpgradeLogic

    '... Wherever possible, choose to copy old values rather than default values

    Protected Friend mobjUpgradeableFormat As CUpgradeableFormat

    ''' <summary>
    ''' Called after the generic copy. bSuccess must be set True, otherwise the upgrade writes
    ''' nothing.
    ''' </summary>
    Public MustOverride Sub ApplyLogic(oldFile As CDataFileContents, newFile As CDataFileContents, bSilent As Boolean, ByRef bSuccess As Boolean)

    Friend Sub SetUpgradeableFormat(objUpgradeableFormat As CUpgradeableFormat)
        mobjUpgradeableFormat = objUpgradeableFormat
    End Sub
End Class
