Imports Zalsaria.Upload

Public Class Progress
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim sDoneKey As String
        Dim UploadID As String = Request.QueryString.Item("UPLID")
        ' This must match the key Default.aspx.vb sets once the upload has been received.
        sDoneKey = "UPLD" + UploadID + "DONE"

        'If DONE key is found in session, file is uploaded, close this page
        If (Session.Item(sDoneKey) IsNot Nothing) Then
            ' Remove the flag so it does not stay in the session after this window closes.
            Session.Remove(sDoneKey)
            Page.RegisterStartupScript("close", "<script language=""javascript"">window.close();</script>")
        Else
            Dim upl As UploadedFile = UploadModule.GetFile(UploadID)

            ' When no upload is found for this ID, the labels stay empty but the page still
            ' refreshes.
            If Not upl Is Nothing Then
                'Compute speed and time left
                upl.ComputeSpeed()

                'Set textual info
                downloaded.Text = String.Format("{0} / {1} ({2:0%})", upl.BytesDoneString, upl.TotalBytesString, upl.DonePercents)
                ' The "0%" format multiplies by 100, so a DonePercents of 0.42 shows as 42%, both
                ' in the text above and as the bar width.
                speed.Text = String.Format("{0}", upl.AvgSpeedString)
                time.Text = String.Format("{0}", upl.TimeLeftString)

                'Set graphical bar info
                bar.Style.Item("width") = upl.DonePercents.ToString("0%")
                ' The name comes from the client, so encode it before showing it.
                file.Text = Server.HtmlEncode(upl.CurrentFile)
            End If

            'Register page to refresh every second
            Response.AddHeader("Refresh", "1,Progress.aspx?UPLID=" + Server.UrlEncode(UploadID))
        End If

    End Sub

End Class
