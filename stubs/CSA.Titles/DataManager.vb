' Stand-in for the data manager of the outside CSA.Titles library (not available here):
' GetRepository.Liens.AddNew inserts a TitleLien into the destination's TitleLiens table through
' its own SqlConnection on ConversionStorage.StorageConnection.ConnectionString.
Namespace Global.CSA.Titles
    Public Class DataManager
        Public Shared Function GetRepository() As TitleRepository
            Return New TitleRepository
        End Function
    End Class

    Public Class TitleRepository
        Public ReadOnly Property Liens As New LienRepository
    End Class

    Public Class LienRepository
        Public Sub AddNew(ByVal lien As Domain.TitleLien)
            Dim values As New Dictionary(Of String, Object) From {
                {"TitleID", lien.TitleID}, {"Number", lien.Number}, {"Released", lien.Released},
                {"ReleaseDateTime", lien.ReleaseDateTime}, {"Notes", lien.Notes}, {"Line1", lien.Line1},
                {"Line2", lien.Line2}, {"Line3", lien.Line3}, {"Line4", lien.Line4},
                {"Amount", lien.Amount}, {"DocID", lien.DocID}}
            Using con As New System.Data.SqlClient.SqlConnection(ConversionStorage.StorageConnection.ConnectionString),
                  cmd As New System.Data.SqlClient.SqlCommand("INSERT INTO TitleLiens (" & String.Join(", ", values.Keys) &
                      ") VALUES (@" & String.Join(", @", values.Keys) & ")", con)
                For Each v In values
                    cmd.Parameters.AddWithValue("@" & v.Key, If(v.Value, DBNull.Value))
                Next
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
