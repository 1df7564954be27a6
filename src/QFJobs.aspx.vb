Imports System.Data.SqlClient

''' <summary>
''' Runs the queued BrandQF jobs (sysCronJob, Type BrandQF, Status New) that Planning's Save and
''' Adjustments' Apply add. The start command requests this page on a schedule, in the place of
''' the production scheduler; QFGen writes its progress into this response.
''' </summary>
Public Class QFJobs
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ds As DataSet = db.doQuery("SELECT * FROM sysCronJob WHERE Type = 'BrandQF' AND Status = 'New' ORDER BY CronJobID")

        For Each job As DataRow In ds.Tables(0).Rows
            Dim param As New Dictionary(Of String, String)
            For Each pair As String In CStr(job("param")).Split("|"c)
                param(pair.Substring(0, pair.IndexOf("="c))) = pair.Substring(pair.IndexOf("="c) + 1)
            Next

            Dim strStatus As String = "Done"
            Dim strResult As String = "Brand QFs generated."
            Try
                Dim gen As New QFGen(CInt(param("Finyear")), CInt(param("BrandID")))
                If CInt(param("CopyBrandID")) > 0 Then
                    gen.CopyBrand(CInt(param("CopyBrandID")))
                Else
                    gen.GenerateBrand()
                End If
            Catch ex As DataException
                'CopyBrand reports its count through a DataException.
                strResult = ex.Message
            Catch ex As Exception
                strStatus = "Error"
                strResult = ex.Message
            End Try

            db.doQuery("UPDATE sysCronJob SET Status = @Status, Result = @Result WHERE CronJobID = @CronJobID",
                       New SqlParameter("@Status", strStatus), New SqlParameter("@Result", strResult), New SqlParameter("@CronJobID", job("CronJobID")))
            Response.Write("<BR>Job " & job("CronJobID") & ": " & strStatus & " - " & Server.HtmlEncode(strResult))
        Next
    End Sub

End Class
