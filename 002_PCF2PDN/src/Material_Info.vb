''' <summary>
''' Collects material attributes from key;value lines. The key is matched without regard to case,
''' and a repeated key overwrites the earlier value.
''' </summary>
Public Class Material_Info
    Public Item_Code As String
    Public Type As String
    Public Spec As String
    Public Clas As String
    Public Material As String
    Public Grade As String
    Public Schedule As String


    Public Sub Read(ByVal LineInfo As String)

        Dim s() As String

        s = Split(LineInfo, ";")
        ' A line without a semicolon has only one element and is skipped, so s(1) below always
        ' exists.
        If UBound(s) < 1 Then Exit Sub
        Select Case UCase(s(0))
            Case "ITEM-CODE"
                ' An ITEM-CODE value is not stored here but handed to AllocateMaterialInfo.
                AllocateMaterialInfo(s(1))
            Case "TYPE"
                Me.Type = s(1)
            Case "SPEC"
                Me.Spec = s(1)
            Case "CLASS"
                Me.Clas = s(1)
            Case "MATERIAL"
                Me.Material = s(1)
            Case "GRADE"
                Me.Grade = s(1)
            Case "SCHEDULE"
                Me.Schedule = s(1)
        End Select
    End Sub

End Class
