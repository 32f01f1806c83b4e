''' <summary>
''' Deletes posts older than the advanced setting's PostDeletePeriod in days, or older than 90 days
''' when no setting exists or the period is not positive. It then writes "Done" and ends the
''' response.
''' </summary>
Public Class Schduler
    Inherits OfficeWallWebPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim deleteDay As Short = 90
        Dim setting = OfficeWallRepository.FindAdvancedSetting()
        If setting IsNot Nothing Then
            If setting.PostDeletePeriod > 0 Then
                deleteDay = setting.PostDeletePeriod
            End If
        End If

        Dim deleteDateTime = DateAdd(DateInterval.Day, -deleteDay, Now)
        OfficeWallRepository.DeletePost(deleteDateTime)

        ' Written only when the deletion succeeded.
        Response.Write("Done")
        Response.End()
    End Sub

End Class
