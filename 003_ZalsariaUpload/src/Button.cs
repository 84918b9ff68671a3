using System;
using System.Web.UI;
using System.Web.UI.WebControls;


namespace Zalsaria.Upload
{
    public class Button : WebControl, IPostBackEventHandler

    {

        /// <summary>
        /// Událost GUI.
        /// </summary>
        public event EventHandler Click;
        private string text;
        private ClientPopUpScript js;

        public Button() :base(HtmlTextWriterTag.Input)
        {
        }

        /// <summary>
        /// Vlastní popisek tlačítka.
        /// </summary>
        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        protected virtual void OnClick(EventArgs e)
        {
            if (Click != null)
                Click(this, e);
        }

        /// <summary>
        /// Vyvolá událost Click.
        /// </summary>
        public void RaisePostBackEvent(string eventArgument)
        {
            OnClick(new EventArgs());
        }

        /// <summary>
        /// Jedinečný identifikátor tohoto uploadu. Pokud tls není povolen, musíte si při submitu
        /// hlídat session proměnnou s tímto identifikátorem
        /// </summary>
        public string UploadGUID
        {
            get {
                if (ViewState["UPLID"] is string)
                    return (string) ViewState["UPLID"];
                else return string.Empty;
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            js = new ClientPopUpScript(this);
            Page.RegisterStartupScript("UPLJS", js.GetScript());
            ViewState["UPLID"] = js.UploadGUID;
            base.OnPreRender(e);
        }

        /// <summary>
        /// Připraví HTML render tlačíka
        /// </summary>
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            writer.AddAttribute("type" , "button");
            writer.AddAttribute("value", text);
            writer.AddAttribute("onClick", js.FunctionName);
            base.AddAttributesToRender(writer);
        }

    }
}
