Namespace Utility
    ''' <summary>
    ''' A text file opened under a Visual Basic file number (Findex), read or written one line at a
    ''' time.
    ''' </summary>
    Public Class File
        Public FileName As String
        Public Findex As Integer = 0

        Public Function OpenFileforReading() As Boolean
            Return OpenFile(OpenMode.Input, OpenAccess.Read, "reading")
        End Function

        Public Function OpenFileforWriting() As Boolean
            Return OpenFile(OpenMode.Output, OpenAccess.Write, "writing")
        End Function

        Private Function OpenFile(ByVal mode As OpenMode, ByVal access As OpenAccess, ByVal purpose As String) As Boolean
            Try
                Findex = FreeFile()
                FileOpen(Findex, FileName, mode, access)
            Catch ex As Exception
                Findex = 0
                ShowError("Unable to open file '" & FileName & "' for " & purpose & ".")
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
