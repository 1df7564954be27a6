Imports System.Web.UI.WebControls

Public Class MyBrands
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Despite its name, this handles the brands checkbox list's PreRender event, not the page
    ''' load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles cblBrands.PreRender
        If Not Page.IsPostBack Then
            If Session("User") Is Nothing Then  ' Initialize User Data
                SystemFunctions.LogginUser(Request, Session)
            End If

            ' Users without blnSpecial are limited to themselves: their own entry is selected and
            ' every other user item is removed. Special users keep the full list.
            If Not Session("USER")("blnSpecial") Then
                Try
                    ' If the user's ID is not in the list, FindByValue gives Nothing and setting
                    ' Selected throws, which sends control to the catch.
                    ddlUser.Items.FindByValue(Session("USER")("UserID")).Selected = True
                Catch ex As Exception
                    ' A user missing from the list keeps only "- Select User -".
                    ddlUser.Items.FindByValue("-1").Selected = True
                Finally
                    ' Walks backward so that removing an item does not shift the indexes still to
                    ' visit.
                    For idx As Integer = ddlUser.Items.Count - 1 To 0 Step -1
                        If Not ddlUser.Items(idx).Selected Then ddlUser.Items.RemoveAt(idx)
                    Next
                    ' Loads the user's brands at once, since a non-special user has no other
                    ' choice to make.
                    btnLoad_Click(sender, e)
                End Try
            End If
        End If
    End Sub

    Protected Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        Dim result As New DataSet

        ' -1 is the "- Select User -" placeholder; choosing it only disables saving.
        If CDbl(ddlUser.SelectedValue) <> -1 Then
            Dim dataguide As DataRow = db.getRow("SELECT * FROM mstUser WHERE UserID = " & ddlUser.SelectedValue, False)
            Try
                ' Any error here, such as a stored region missing from the list, is swallowed and
                ' leaves the region selection as it was.
                If dataguide("strRegion") <> ddlRegion.SelectedValue Then
                    ddlRegion.ClearSelection()
                    ddlRegion.Items.FindByValue(dataguide("strRegion")).Selected = True
                End If
            Catch ex As Exception
            End Try

            cblBrands.ClearSelection()

            result = db.doQuery("SELECT * FROM mstUserBrand WHERE refUserID = " & ddlUser.SelectedValue)

            ' Ticks each brand linked to the user; linked brands not in the list are skipped by
            ' the empty catch.
            For Each dr In result.Tables(0).Rows
                Try
                    cblBrands.Items.FindByValue(dr("refBrandID")).Selected = True
                Catch ex As Exception
                End Try
            Next

            btnSave.Enabled = True
        Else
            btnSave.Enabled = False
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If CDbl(ddlUser.SelectedValue) <> -1 Then
            ' Replaces the user's brand links wholesale: it deletes them all, then inserts one row
            ' per ticked brand.
            db.doQuery("DELETE FROM mstUserBrand WHERE refUserID = " & ddlUser.SelectedValue)
            For Each brand As ListItem In cblBrands.Items
                If brand.Selected Then
                    db.doQuery("INSERT INTO mstUserBrand(refUserID, refBrandID) VALUES (" & ddlUser.SelectedValue & ", " & brand.Value & ")")
                End If
            Next

            db.doQuery("UPDATE mstUser SET strRegion = '" & Replace(ddlRegion.SelectedValue, "'", "''") & "' WHERE UserID = " & ddlUser.SelectedValue)
            ' Keeps the session's cached region in step when users edit their own record.
            If Session("USER")("UserID") = ddlUser.SelectedValue Then Session("USER")("strRegion") = ddlRegion.SelectedValue

            ' Rebinding rebuilds the items, so btnLoad_Click reapplies the ticks from the saved
            ' rows.
            cblBrands.DataBind()
            btnLoad_Click(sender, e)
        End If
    End Sub

    Private Sub MyBrands_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Dim imgLoading As Image = Page.Master.FindControl("imgLoading")
        imgLoading.CssClass = "invisible"
    End Sub
End Class
