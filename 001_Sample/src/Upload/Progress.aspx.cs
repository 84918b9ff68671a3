/*
 * Shows the progress of an upload, found by the UPLID query value, and refreshes itself every
 * second. If the session flag that the upload form sets after a finished upload is present, the
 * page clears the flag and closes its browser window. Otherwise it reads the progress record from
 * UploadModule and fills the labels and the bar.
 */
namespace Upload
{
    using System;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Web.UI.HtmlControls;

    public class Progress : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.Label downloaded;
        protected System.Web.UI.WebControls.Label speed;
        protected System.Web.UI.WebControls.Label time;
        protected System.Web.UI.WebControls.Label file;
        protected System.Web.UI.HtmlControls.HtmlGenericControl bar;

        private void Page_Load(object sender, System.EventArgs e)
        {
            string uploadID = Request.QueryString["UPLID"]; // ziskej ID uploadu
            string session_done = "UPLD" + uploadID + "DONE";
            // The key matches the one Default sets after a finished upload. Removing it here means
            // the window closes only once.
            if (Session[session_done] != null)
            {
                Session.Remove(session_done);
                Page.RegisterStartupScript("close", "<script language=\"javascript\">window.close();</script>");
            }
            else
            {
                Zalsaria.Upload.UploadedFile file_info = Zalsaria.Upload.UploadModule.GetFile(uploadID); // ziskej informace o uploadu

                // Null when no record exists for this ID. The labels are then left unset, but the
                // refresh below still runs.
                if (file_info != null)
                {
                    file_info.ComputeSpeed();
                    // The "0%" format multiplies by 100, so a DonePercents of 0.42 shows as "42%".
                    downloaded.Text = string.Format("{0} / {1} ({2:0%})", file_info.BytesDoneString, file_info.TotalBytesString, file_info.DonePercents);
                    speed.Text = string.Format("{0}", file_info.AvgSpeedString);
                    time.Text = string.Format("{0}", file_info.TimeLeftString);
                    // The same fraction, formatted this way, sets the CSS width, so the bar grows
                    // with the upload.
                    bar.Style["width"] = file_info.DonePercents.ToString("0%");

                    // Encoded so that markup characters in the name show as text.
                    file.Text = HttpUtility.HtmlEncode(file_info.CurrentFile);
                }


                // This reloads the page after one second with the same ID. It is not sent on the
                // done branch, so polling stops once the flag is seen.
                Response.AddHeader("Refresh", "1,Progress.aspx?UPLID=" + uploadID); // prime volani Progress.aspx kazdou sekundu, s parametrem UPLID jeste nahore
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
