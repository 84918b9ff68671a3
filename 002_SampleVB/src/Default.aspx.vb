Imports Zalsaria.Upload

Public Class _Default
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
        ' Read the statistics into upl before RemoveFile is called with the same GUID.
        Dim upl As UploadedFile = UploadModule.GetFile(submit_btn.UploadGUID)
        If Me.IsPostBack And Request.Files.Count > 0 AndAlso upl IsNot Nothing Then

            result.Visible = True

            ' The DONE key set below must match the "UPLD" + id + "DONE" key that Progress.aspx.vb
            ' checks.
            UploadModule.RemoveFile(submit_btn.UploadGUID)

            'Tell progress page that it can close 
            Session.Item("UPLD" + submit_btn.UploadGUID + "DONE") = True

            ' The file name comes from the client, so encode it before showing it.
            file_name.Text = Server.HtmlEncode(Request.Files.Item(0).FileName)
            file_size.Text = upl.TotalBytesString
            avg_speed.Text = upl.AvgSpeedString
            total_time.Text = upl.TotalTimeString
        End If
    End Sub

End Class
