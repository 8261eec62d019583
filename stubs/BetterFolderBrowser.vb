' Stand-in for the BetterFolderBrowser library, which can't be had here: the members that
' thePublisher calls, handed on to the WinForms FolderBrowserDialog.
Imports System.ComponentModel

Namespace WK.Libraries.BetterFolderBrowserNS

    Public Class BetterFolderBrowser
        Inherits Component

        ''' <summary>Set only by a test: answers in place of the window.</summary>
        Public Shared Answer As Func(Of BetterFolderBrowser, DialogResult)

        Public Property Multiselect As Boolean
        Public Property RootFolder As String
        Public Property Title As String
        Public Property SelectedFolder As String

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            If Answer IsNot Nothing Then Return Answer(Me)
            Using dialog As New FolderBrowserDialog With {.Description = Title, .SelectedPath = RootFolder}
                Dim result = dialog.ShowDialog(owner)
                If result = DialogResult.OK Then SelectedFolder = dialog.SelectedPath
                Return result
            End Using
        End Function
    End Class

End Namespace
