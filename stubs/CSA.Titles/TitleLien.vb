' Stand-in for the TitleLien entity of the outside CSA.Titles library (not available here): one
' row of the destination's TitleLiens table, with the members ProcessLienUpdates sets.
Namespace Global.CSA.Titles.Domain
    Public Class TitleLien
        Public Property TitleID As Integer
        Public Property Number As String
        Public Property Released As Boolean
        Public Property ReleaseDateTime As Date?
        Public Property Notes As String
        Public Property Line1 As String
        Public Property Line2 As String
        Public Property Line3 As String
        Public Property Line4 As String
        Public Property Amount As Decimal?
        Public Property DocID As Integer?
    End Class
End Namespace
