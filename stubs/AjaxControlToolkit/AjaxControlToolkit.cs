// Stand-in for the AjaxControlToolkit, a control library no package registry serves here.
// Only TabContainer and TabPanel, the two types the site uses: the container renders a row of tab
// headers and its panels, showing the ActiveTabIndex panel; clicking a header shows its panel.
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace AjaxControlToolkit
{
    [ParseChildren(false), PersistChildren(true)]
    public class TabContainer : WebControl, INamingContainer
    {
        public TabContainer() : base(HtmlTextWriterTag.Div) { }

        public int ActiveTabIndex { get; set; }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            List<TabPanel> tabs = Controls.OfType<TabPanel>().ToList();
            writer.Write("<div class=\"ajax__tab_header\">");
            for (int i = 0; i < tabs.Count; i++)
            {
                TabPanel tab = tabs[i];
                writer.Write("<span class=\"ajax__tab\" onclick=\"var p=document.getElementById('{0}').children;for(var i=1;i<p.length;i++)p[i].style.display=(i=={1}?'':'none');\">",
                    ClientID, i + 1);
                writer.WriteEncodedText(tab.HeaderText);
                writer.Write("</span>");
            }
            writer.Write("</div>");
            for (int i = 0; i < tabs.Count; i++)
            {
                if (i != ActiveTabIndex) tabs[i].Style["display"] = "none";
                tabs[i].RenderControl(writer);
            }
        }
    }

    [ParseChildren(true), PersistChildren(false)]
    public class TabPanel : WebControl, INamingContainer
    {
        public TabPanel() : base(HtmlTextWriterTag.Div) { }

        public string HeaderText { get; set; }

        [PersistenceMode(PersistenceMode.InnerProperty), TemplateInstance(TemplateInstance.Single), Browsable(false)]
        public ITemplate ContentTemplate { get; set; }

        protected override void OnInit(System.EventArgs e)
        {
            if (ContentTemplate != null) ContentTemplate.InstantiateIn(this);
            base.OnInit(e);
        }
    }
}
