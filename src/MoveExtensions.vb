Imports System.Runtime.CompilerServices

Module MoveExtensions
    ''' <summary>
    ''' Moves the file, trying up to <paramref name="tries"/> times with a pause of
    ''' <paramref name="pauseMs"/> milliseconds after each failure; the last failure is thrown.
    ''' </summary>
    <Extension>
    Public Sub TryToMoveTo(item As FileInfo, destination As String, pauseMs As Integer, tries As Integer)
        Retry(Sub() item.MoveTo(destination), pauseMs, tries)
    End Sub

    ''' <summary>Moves the folder, trying again as the FileInfo form does.</summary>
    <Extension>
    Public Sub TryToMoveTo(item As DirectoryInfo, destination As String, pauseMs As Integer, tries As Integer)
        Retry(Sub() item.MoveTo(destination), pauseMs, tries)
    End Sub

    Private Sub Retry(move As Action, pauseMs As Integer, tries As Integer)
        For attempt = 1 To tries
            Try
                move()
                Return
            Catch When attempt < tries
                Threading.Thread.Sleep(pauseMs)
            End Try
        Next
    End Sub
End Module
