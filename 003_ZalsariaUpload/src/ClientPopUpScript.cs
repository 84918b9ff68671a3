using System;
using System.Text;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Security.Cryptography;

namespace Zalsaria.Upload
{

    /// <summary>
    /// Třída starající se o vygenerování kódu starající se o klientskou část uploadu. Generuje
    /// Javascript kód, který se použije pro obsloužení kliknutí na tlačítko odesílající soubor.
    /// </summary>
    public class ClientPopUpScript
    {

        /// <summary>
        /// Šířka pop-up okna v pixelech
        /// </summary>
        private int sirka_okna = 410;

        /// <summary>
        /// Výška pop-up okna v pixelech
        /// </summary>
        private int vyska_okna = 150;

        /// <summary>
        /// Název funkce v Javascriptu
        /// </summary>
        private string nazev_funkce;

        /// <summary>
        /// Stránka, která se zobrazí v nově otevřeném okně.
        /// </summary>
        private string nazev_stranky = "Progress.aspx";

        /// <summary>
        /// WebControls.Page, na které se komponenta nachází
        /// </summary>
        private Page stranka;

        /// <summary>
        /// Control, na které se klientská funkce naváže jako handler. Zde je tedy naváznáno na
        /// UploadButton.
        /// </summary>
        private Control control;

        /// <summary>
        /// Jedinečný identifikátor probíhajícího uploadu.
        /// </summary>
        private string upload_guid = string.Empty;

        /// <summary>
        /// Má se automaticky spustit i postback?
        /// </summary>
        private bool generovat_post_back = true;

        /// <summary>
        /// Mají se generovat HTML script tagy?
        /// </summary>
        private bool generovat_script_tagy = true;

        /// <summary>
        /// Má se generovat funkce (true) nebo jen její tělo (false)
        /// </summary>
        private bool generovat_funkci = true;

        /// <summary>
        /// Pokud použijete jako page, na které se vloží pop-up okno, nějakou svoji stránku místo
        /// existující, napište její url sem.
        /// </summary>
        public string ProgressPage
        {
            get { return nazev_stranky; }
            set { nazev_stranky = value; }
        }

        /// <summary>
        /// Vytvoří objekt s generátorem kódu pro Javascript. V podstatě je tato třída helperem pro
        /// UploadButton.
        /// </summary>
        /// <param name="page">Stránka, na které má být komponenta vygenerována</param>
        public ClientPopUpScript (Page page)
        {
            Control = null;
            Page = page;
        }

        /// <summary>
        /// Js funkce bude nastavena podle jména controlu.
        /// </summary>
        public ClientPopUpScript (Control control)
        {
            Control = control;
            Page = control.Page;
        }

        /// <summary>
        /// Jedinečný identifikátor probíhajícího uploadu.
        /// </summary>
        public string UploadGUID { get { return upload_guid; } }

        /// <summary>
        /// Název funkce v Javascriptu
        /// </summary>
        public string FunctionName {
            get { return nazev_funkce; }
            set { NastavitNazevFunkce(value, control); }
        }

        private void NastavitNazevFunkce(string n, Control c)
        {
            if (n != null) nazev_funkce = n;
            else if (control != null) nazev_funkce = c.ClientID + "_click()";
        }

        /// <summary>
        /// WebControls.Page, na které se komponenta nachází
        /// </summary>
        public Page Page { get { return stranka; } set { stranka = value; } }

        /// <summary>
        /// Šířka pop-up okna v pixelech
        /// </summary>
        public int WindowWidth { get { return sirka_okna; } set { sirka_okna = value; } }

        /// <summary>
        /// Výška pop-up okna v pixelech
        /// </summary>
        public int WindowHeight { get { return vyska_okna; } set { vyska_okna = value; } }

        /// <summary>
        /// Automaticky spustit i postback?
        /// </summary>
        public bool GeneratePostBack
        { get { return generovat_post_back; } set { generovat_post_back = value; } }

        /// <summary>
        /// Mají se generovat HTML script tagy?
        /// </summary>
        public bool GenerateEnclosingTags
        { get { return generovat_script_tagy; } set { generovat_script_tagy = value; } }

        /// <summary>
        /// Má se generovat funkce (true) nebo jen její tělo (false)
        /// </summary>
        public bool GenerateFunction
        { get { return generovat_funkci; } set { generovat_funkci = value; } }

        /// <summary>
        /// Vrací Control, na kterém se naváže vzniklý kód.
        /// </summary>
        public Control Control {
            get { return control; }
            set { control = value; NastavitNazevFunkce(nazev_funkce, value); }
        }

        /// <summary>
        /// Generuje Javascript kód
        /// </summary>
        public string GetScript()
        {
            StringBuilder b = new StringBuilder();

            // získaní unikátního ID calende s uploadem
            byte[] bs = new byte[10];
            upload_guid = string.Empty;
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetNonZeroBytes(bs);
            foreach (byte c in bs)
            {
                if (c < 16) upload_guid += "0";
                upload_guid += c.ToString("x");
            }

            // získání formu dané stránky
            Control p = this.control != null ? this.control.Parent : this.stranka.Form;
            while (!(p is HtmlForm)) p = p.Parent;

            // generování scriptu
            if (generovat_script_tagy) b.Append("<script language=\"javascript\" type=\"text/javascript\">\n<!--\n");
            if (generovat_funkci) {
                b.Append("function ");
                b.Append(nazev_funkce);
                b.Append("\n{\n");
            }

            b.Append("\tvar frm = document.forms['" + p.ClientID + "'];\n");
            b.Append("\tfor (var i=0;i<frm.elements.length;i++)\n");
            b.Append("\t\tif (frm.elements[i].type=='file' && frm.elements[i].value!='') {\n");
            b.Append("\t\t\tif (frm.action.match(/(&|&amp;|\\?)UPLID=[0-9a-f]{20}$/)) frm.action = frm.action.substr(0,frm.action.length-26);\n");
            b.Append("\t\t\telse frm.action += frm.action.indexOf('?')!=-1 ? '&' : '?';\n");
            b.Append("\t\t\tfrm.action += 'UPLID="+upload_guid+"';\n");

            b.Append("\t\t\tvar params = 'width="+sirka_okna+", height="+vyska_okna+", location=no, menubar=no, resizable=no, scrollbars=no, status=no, titlebar=no, toolbar=no';\n");

            b.Append("\t\t\twindow.open('"+nazev_stranky+"?UPLID="+upload_guid+"', 'UPLID"+upload_guid+"', params, true);\n");

            b.Append("\t\t\tbreak;\n");
            b.Append("\t\t}\n");
            if (generovat_post_back && control!=null)
                b.Append("\t"+stranka.GetPostBackClientEvent(control, "click")+";\n");
            if (generovat_funkci) b.Append("}\n");
            if (generovat_script_tagy) b.Append("//-->\n</script>");
            return b.ToString();
        }

        /// <summary>
        /// Vloží script na stránku.
        /// </summary>
        /// <param name="key">Unikátní identifikátor</param>
        public void PlaceJavaScriptOnPage (string key)
        {
            Page.RegisterClientScriptBlock(key, GetScript());
        }

    }
}
