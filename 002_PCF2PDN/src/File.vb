Namespace Utility
    ''' <summary>
    ''' A text file opened under a Visual Basic file number (Findex), read or written one line at a
    ''' time.
    ''' </summary>
    Public Class File
        Public FileName As String
        Public Findex As Integer = 0

        Public Function OpenFileforReading() As Boolean
            Try
                Findex = FreeFile()
                FileOpen(Findex, FileName, OpenMode.Input, OpenAccess.Read)
            Catch ex As Exception
                Findex = 0
                ShowError("Unable to open file '" & FileName & "' for reading.")
                Return False
            End Try
            Return True
        End Function

        Public Function OpenFileforWriting() As Boolean
            Try
                Findex = FreeFile()
                FileOpen(Findex, FileName, OpenMode.Output, OpenAccess.Write)
            Catch ex As Exception
                Findex = 0
                ShowError("Unable to open file '" & FileName & "' for writing.")
                Return False
            End Try
            Return True
        End Function

        Public Function Read() As String
            Return LineInput(Findex)
        End Function

        Public Sub Write(ByVal line As String)
            PrintLine(Findex, line)
        End Sub

        ''' <summary>
        ''' Does nothing for a file that is not open.
        ''' </summary>
        Public Sub CloseFile()
            If Findex <> 0 Then FileClose(Findex)
            Findex = 0
        End Sub
    End Class
End Namespace
