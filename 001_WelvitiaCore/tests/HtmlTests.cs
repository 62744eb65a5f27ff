/*
 * Tests of the HTML helper. Tag builders are joined into a report page and compared as exact
 * strings, so any change to spacing, attribute order or the "; " after each style property breaks
 * them. The second test also checks heading levels, entity decoding and a welvitia: link that
 * carries its parameters as escaped JSON.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Xunit;

namespace Welvitia.Core.Tests
{
    public class HtmlTests
    {
        [Fact]
        public void ReportHtmlIsBuiltFromTags()
        {
            var html = HTML.HtmlContent(HTML.Heading(2, "Pedido") + HTML.Paragraph(HTML.FontBold("Total") + HTML.Spaces(2) + "10", HTML.StyleAttribute(fontColor: "red", textAlign: HTML.TextAlign.center)), HTML.StyleBodyByDefault());
            Assert.Equal("<html><head><style>body {font-family:Segoe UI; font-size:12; padding:5px;; }</style></head><body>"
                + "<h2>Pedido</h2><p style=\"color:red; text-align:center; \"><b>Total</b>&nbsp;&nbsp;10</p></body></html>", html);
        }

        [Fact]
        public void TagRulesAndLinks()
        {
            // Level 9 gives h6 and level 0 gives h1; the optional third argument is inserted into
            // the opening tag.
            Assert.Equal("<h6>T</h6>", HTML.Heading(9, "T"));
            Assert.Equal("<h1 class=\"x\">T</h1>", HTML.Heading(0, "T", "class=\"x\""));
            // A run of spaces becomes alternating plain spaces and &nbsp;, so four spaces become "
            // &nbsp; &nbsp;".
            Assert.Equal("a &nbsp; &nbsp;b", HTML.KeepSpaces("a    b"));
            Assert.Equal(string.Empty, HTML.StyleAttribute());
            Assert.Equal("<ol><li>a</li></ol><ul></ul>", HTML.ListStart(true) + HTML.ListItem("a") + HTML.ListEnd(true) + HTML.ListStart(false) + HTML.ListEnd(false));
            Assert.Equal("<table><tr><th colspan=2>h</th><td>v</td></tr></table>", HTML.TableStart() + HTML.TableRowStart() + HTML.TableColumnHeader("h", "colspan=2") + HTML.TableColumn("v") + HTML.TableRowEnd() + HTML.TableEnd());
            Assert.False(HTML.IsLink("About:Blank"));
            Assert.Equal("<b> & á", HTML.ToText("&lt;b&gt; &amp; &#225;"));

            var link = HTML.HyperlinkWelvitia("Ver", new ParametersDictionary { { "Nota", 5 }, { "Serie", "A B" } });
            Assert.StartsWith("<a href=\"welvitia:", link);
            Assert.EndsWith("\">Ver</a>", link);
            var href = link.Substring("<a href=\"welvitia:".Length, link.Length - "<a href=\"welvitia:".Length - "\">Ver</a>".Length);
            Assert.DoesNotContain(" ", href);
            // The href after welvitia: is URI-escaped JSON of the parameters; Json.NET reads an
            // integer into object as long, hence 5L.
            var parameters = JsonConvert.DeserializeObject<Dictionary<string, object>>(Uri.UnescapeDataString(href));
            Assert.Equal(5L, parameters["Nota"]);
            Assert.Equal("A B", parameters["Serie"]);
        }
    }
}
