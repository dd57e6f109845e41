' Stand-in for the iKnowledgeBase module's API: creates an info nugget (tblKBNuggets) from a nugget template
' (tblKBNuggetTemplates) in the application database.
Imports System.Configuration
Imports System.Data.SqlClient

Namespace iKnowledgeBase
    Public Class KBAPI
        ' Returns the new NuggetID, or 0 with ErrMsg set.
        Public Shared Function CreateNuggetFromTemplate(ByVal TemplateID As Integer, ByRef ErrMsg As String) As Integer
            Try
                Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("AppConnectionString").ConnectionString), cmd As New SqlCommand("SELECT Title, Content FROM tblKBNuggetTemplates WHERE TemplateID=@t", cn)
                    cmd.Parameters.AddWithValue("@t", TemplateID)
                    Dim dt As New DataTable
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    If dt.Rows.Count = 0 Then ErrMsg &= "Nugget template " & TemplateID & " not found. " : Return 0
                    Dim c As HttpContext = HttpContext.Current
                    cmd.CommandText = "INSERT INTO tblKBNuggets (TemplateID, Title, Content, CreatedBy, CreatedDate) VALUES (@t, @title, @content, @by, GETDATE()); SELECT SCOPE_IDENTITY()"
                    cmd.Parameters.AddWithValue("@title", dt.Rows(0)("Title"))
                    cmd.Parameters.AddWithValue("@content", dt.Rows(0)("Content"))
                    cmd.Parameters.AddWithValue("@by", Val(If(c IsNot Nothing AndAlso c.Session IsNot Nothing, c.Session("LoginID"), 0) & ""))
                    cn.Open()
                    Return CInt(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                ErrMsg &= ex.Message & " "
                Return 0
            End Try
        End Function
    End Class
End Namespace
