Imports System.Data.SqlClient
''' <summary>
''' Every successful check needs a USERS row that matches all three inputs together; the values go
''' to the query as SqlParameters, not as SQL text.
''' </summary>
Public Class UserLogin
    Dim CON As New SqlConnection(ConfigurationManager.ConnectionStrings("project").ConnectionString)
    Dim Da As New SqlDataAdapter
    Dim ds As New DataSet

#Region " I/P "

    Public ID As Integer
    Public PASS As String
    Public u_key As String

#End Region

#Region "Procedure "
    Function LOGIN() As Boolean
        Dim cMd As SqlCommand
        Dim p As New SqlParameter("@id", SqlDbType.Decimal)
        Dim p2 As New SqlParameter("@pass", SqlDbType.NVarChar)
        Dim p3 As New SqlParameter("@u_key", SqlDbType.Decimal)

        cMd = New SqlCommand("SELECT * FROM USERS where user_id=@id and password=@pass and user_key=@u_key")
        cMd.Parameters.Add(p).Value = ID
        cMd.Parameters.Add(p2).Value = PASS
        cMd.Parameters.Add(p3).Value = u_key

        cMd.Connection = CON

        Da.SelectCommand = cMd
        ' Fill opens CON when it is closed and closes it again afterwards. Rows are added to the
        ' ds field, which lives as long as the instance, so a second LOGIN call on the same
        ' instance also counts the rows of the first.
        Da.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region


End Class
