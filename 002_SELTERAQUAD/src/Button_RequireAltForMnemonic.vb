Imports System.Windows.Forms

''' <summary>
''' A button whose mnemonic fires only while Alt is held, so a bare letter typed elsewhere on the
''' form never clicks it.
''' </summary>
Public Class Button_RequireAltForMnemonic
    Inherits Windows.Forms.Button

    Private mOriginalText As String = Nothing
    Private mbDisabledMnemonicKeys As Boolean = False

    ' This is called whenever a control adopts a mnemonic, eg &Ok
    ' If it's overlapped, e.g. by typing the right letter which is captured by
    ' the textbox in a form, then the control is still allowed through this filter
    ' if it gets focus and then you press &O. This is irritating when using the
    ' calendar control on FirstLook which provides non-alt options for &C and &D.
    ' Only a key press with Alt held down invokes a click event.
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        Dim bProcessClick As Boolean
        ' ModifierKeys reads the live keyboard state, not state carried with charCode.
        If ModifierKeys And Keys.Alt Then
            bProcessClick = MyBase.ProcessMnemonic(charCode)
        Else
            bProcessClick = False
        End If

        Return bProcessClick
    End Function

    Public Sub DisableMnemonicKeys()
        ' The guard keeps a second call from overwriting mOriginalText with the already stripped
        ' text.
        If Not mbDisabledMnemonicKeys Then
            ' Not already disabled
            ' Pick up the original TEXT and save away so we can re-establish it
            mOriginalText = Text
            ' If it's there, remove the & sign
            Text = Replace(Text, "&", "")
            ' Prevent keyboard navigation by mnemonics 
            UseMnemonic = False
            mbDisabledMnemonicKeys = True
        End If
    End Sub

    Public Sub EnableMnemonicKeys()
        If mbDisabledMnemonicKeys Then
            ' mnemonic keys are disabled, so re-enable
            Text = mOriginalText
            UseMnemonic = True
            mbDisabledMnemonicKeys = False
        End If
    End Sub
End Class
