' Stand-in for the InformationBox library, which can't be had here: the one Show form that
' thePublisher calls, handed on to the WinForms MessageBox.
Namespace InfoBox

    Public Enum InformationBoxInitialization
        FromScopeAndParameters
    End Enum

    Public Enum InformationBoxButtons
        OK = MessageBoxButtons.OK
        OKCancel = MessageBoxButtons.OKCancel
    End Enum

    Public Enum InformationBoxIcon
        None = MessageBoxIcon.None
        [Error] = MessageBoxIcon.Error
        Question = MessageBoxIcon.Question
        Warning = MessageBoxIcon.Warning
    End Enum

    Public Enum InformationBoxResult
        OK = DialogResult.OK
        Cancel = DialogResult.Cancel
    End Enum

    Public Class InformationBox
        ''' <summary>Set only by a test: answers (text, title) in place of the window.</summary>
        Public Shared Answer As Func(Of String, String, InformationBoxResult)

        Public Shared Function Show(text As String, title As String, helpFile As String, helpTopic As String,
                                    initialization As InformationBoxInitialization,
                                    buttons As InformationBoxButtons, icon As InformationBoxIcon) As InformationBoxResult
            If Answer IsNot Nothing Then Return Answer(text, title)
            Return CType(MessageBox.Show(text, title, CType(buttons, MessageBoxButtons), CType(icon, MessageBoxIcon)), InformationBoxResult)
        End Function
    End Class

End Namespace
