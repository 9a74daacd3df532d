''' <summary>
''' Stores one numbered node position copied into its own Position by Process, and writes it as an
''' MNODE record that ends with Iden (default 2).
''' </summary>
Public Class Nodes
    Public Index As Integer
    Public Pos As New Position
    Public Iden As Integer = 2

    Sub Process(ByVal nindex As Integer, ByVal node As Position)

        Pos.x = node.x
        Pos.y = node.y
        Pos.z = node.z
        Index = nindex

    End Sub

    Sub write()

        ' write the Pdn file

        Nfile.Write(MNODE & "," & Index & "," & Pos.x & "," & Pos.y & "," & Pos.z & "," & Iden)

    End Sub
End Class
