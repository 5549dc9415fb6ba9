' Opens the language-specific compiled help file at the topic whose id is passed in.
Option Strict On
Option Explicit On
Module mHelpProvider

    '=============================================================================
    Friend Sub HelpCall(ByVal pHelpContext As String)
        Dim helpFile As String
        Dim helpNav As System.Windows.Forms.HelpNavigator

        helpNav = New System.Windows.Forms.HelpNavigator

        helpNav = Windows.Forms.HelpNavigator.TopicId
        ' An empty context falls back to topic id "90000"; a Nothing argument would fail here on
        ' Length.
        If pHelpContext.Length = 0 Then pHelpContext = "90000"
        ' The file is expected next to the executable, named by the current language code from
        ' mTexts.
        helpFile = My.Application.Info.DirectoryPath & "\A3Help_" & mTexts.getLanguage & ".chm"
        System.Windows.Forms.Help.ShowHelp(Nothing, helpFile, helpNav, pHelpContext)

    End Sub

End Module
''''''''''''''''''''''''''''''''''''' end of mHelpProvider '''''''''''''''''''''''''''''
