namespace Sample
{
    using System;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;

    /// <summary>
    /// Shows the outcome of a finished upload on postback and tells the progress pop-up that it may
    /// close.
    /// </summary>
    public class _Default : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.Label file_name;
        protected System.Web.UI.WebControls.Label file_size;
        protected System.Web.UI.WebControls.Label avg_speed;
        protected System.Web.UI.WebControls.Label total_time;
        protected System.Web.UI.HtmlControls.HtmlTable vysledek;
        protected System.Web.UI.WebControls.Panel result;
        protected Zalsaria.Upload.Button submit_btn;

        private void Page_Load(object sender, EventArgs e)
        {
            // pokud je to zpetny postback (tj. druhy napr. po odeslani formulare)
            if (IsPostBack)
            {
                // Read the upload statistics before RemoveFile drops them for this UploadGUID.
                Zalsaria.Upload.UploadedFile file_up = Zalsaria.Upload.UploadModule.GetFile(submit_btn.UploadGUID);
                if (Request.Files.Count > 0 && file_up != null)
                { // a existuje dokonceny upload, zobraz pripadne vysledky
                    result.Visible = true;
                    Zalsaria.Upload.UploadModule.RemoveFile(submit_btn.UploadGUID);
                    // Progress.aspx polls for this session key, built from the same UPLD prefix
                    // and DONE suffix, and closes the pop-up when it appears.
                    Session["UPLD" + submit_btn.UploadGUID + "DONE"] = true;

                    // The client-supplied file name is HTML-encoded before it reaches the label.
                    file_name.Text = HttpUtility.HtmlEncode(Request.Files[0].FileName);
                    file_size.Text = file_up.TotalBytesString;
                    avg_speed.Text = file_up.AvgSpeedString;
                    total_time.Text = file_up.TotalTimeString;

                }
            }
        }

        #region Web Form Designer generated code

        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);

        }
        #endregion
    }
}
