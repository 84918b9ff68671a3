/*
 * Tests ClientPopUpScript's JavaScript on a Page built in memory, with no request and no page
 * lifecycle. NewPage gives each test a page whose form "form1" has already run its init, and
 * ForButton puts a "submit_btn" Button into that form before it wraps the button in a
 * ClientPopUpScript. The tests change the script's options and then match the text that GetScript
 * returns. One test builds the script from the page alone, and the last one checks the Button on
 * its own.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Xunit;

namespace Zalsaria.Upload.Tests
{
    public class ClientPopUpScriptTests
    {
        /// <summary>
        /// Exposes the protected OnInit, so a test can run a form's init without running a page
        /// lifecycle.
        /// </summary>
        private class StartedForm : HtmlForm
        {
            public void Start() { OnInit(EventArgs.Empty); }
        }

        /// <summary>A page whose form "form1" has started, and so is the page's form.</summary>
        private static Page NewPage()
        {
            Page page = new Page();
            StartedForm form = new StartedForm();
            form.ID = "form1";
            page.Controls.Add(form);
            // The form is added to the page before Start, so that its init runs with the page as
            // its Page.
            form.Start();
            return page;
        }

        private static ClientPopUpScript ForButton()
        {
            Button button = new Button();
            button.ID = "submit_btn";
            // The button sits in the page's form, and the script names that form as
            // document.forms['form1'].
            NewPage().Form.Controls.Add(button);
            return new ClientPopUpScript(button);
        }

        [Fact]
        public void EachScriptCarriesAFreshUploadIdOfTwentyHexDigits()
        {
            ClientPopUpScript js = ForButton();
            HashSet<string> ids = new HashSet<string>();
            // Calls GetScript 200 times on one instance. HashSet.Add returns false on a repeat, so
            // this shows that each call gives UploadGUID a new value that is not used again in the
            // run.
            for (int i = 0; i < 200; i++)
            {
                string script = js.GetScript();
                Assert.Matches("^[0-9a-f]{20}$", js.UploadGUID);
                Assert.Contains("'UPLID=" + js.UploadGUID + "'", script);
                Assert.True(ids.Add(js.UploadGUID));
            }
        }

        [Theory]
        [InlineData(true, true)]
        [InlineData(true, false)]
        [InlineData(false, true)]
        [InlineData(false, false)]
        public void BracesAndTagsFollowTheOptions(bool tags, bool function)
        {
            ClientPopUpScript js = ForButton();
            js.GenerateEnclosingTags = tags;
            js.GenerateFunction = function;
            string script = js.GetScript();
            // Counting the pieces from Split compares how many '{' and '}' there are. For example,
            // "a{b}c" splits into two pieces either way. This checks equal counts, not nesting.
            Assert.Equal(script.Split('{').Length, script.Split('}').Length);
            // With the function option on, the script opens with the function header, and with the
            // tags option also on, the tag and HTML comment come before it. With the function
            // option off, StartsWith must give false in both cases.
            Assert.Equal(function, script.StartsWith(tags ? "<script language=\"javascript\" type=\"text/javascript\">\n<!--\nfunction submit_btn_click()\n{" : "function submit_btn_click()\n{"));
            Assert.Equal(tags, script.EndsWith("//-->\n</script>"));
            Assert.Contains("document.forms['form1']", script);
        }

        [Fact]
        public void OptionsShapeThePopUpAndThePostBack()
        {
            ClientPopUpScript js = ForButton();
            // With the default options, the script posts back with the button's ID and the
            // argument 'click'.
            Assert.Contains("__doPostBack('submit_btn','click');", js.GetScript());
            js.ProgressPage = "Upload/Status.aspx";
            js.WindowWidth = 300;
            js.WindowHeight = 120;
            js.GeneratePostBack = false;
            // FunctionName includes its parentheses, since "function go()" is expected as written.
            js.FunctionName = "go()";
            string script = js.GetScript();
            Assert.Contains("window.open('Upload/Status.aspx?UPLID=" + js.UploadGUID + "'", script);
            Assert.Contains("width=300, height=120", script);
            Assert.Contains("function go()", script);
            Assert.DoesNotContain("__doPostBack", script);
        }

        [Fact]
        public void ScriptForAPageAloneUsesThePagesForm()
        {
            Page page = NewPage();
            // Built from the page and not from a button, the script takes the page's form and, in
            // the default options, makes no postback call.
            ClientPopUpScript js = new ClientPopUpScript(page);
            js.FunctionName = "go()";
            js.PlaceJavaScriptOnPage("upload");
            // PlaceJavaScriptOnPage registers the script under the key it is given.
            Assert.True(page.ClientScript.IsClientScriptBlockRegistered("upload"));
            string script = js.GetScript();
            Assert.Contains("function go()\n{\n\tvar frm = document.forms['form1'];", script);
            Assert.DoesNotContain("__doPostBack", script);
        }

        [Fact]
        public void ButtonRaisesClickWhenItsPostBackArrives()
        {
            Button button = new Button();
            bool clicked = false;
            button.Click += delegate { clicked = true; };
            ((IPostBackEventHandler) button).RaisePostBackEvent("click");
            Assert.True(clicked);
        }
    }
}
