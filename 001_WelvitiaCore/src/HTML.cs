/*
 * Builds HTML markup as plain strings for reports, from single elements up to a whole page. Every
 * public builder funnels into the private TagStart, TagEnd and Tag helpers at the end, which wrap
 * content in opening and closing tags and add an attribute string only when one is given. The
 * paired Start/End methods let callers stream nested structures such as tables, lists and
 * divisions piece by piece, so each End must follow its Start in the right nesting order. Style
 * and StyleAttribute assemble inline CSS that callers pass as the attributes argument.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Welvitia.Core
{
    /// <summary>
    /// Permite crear etiquetas con estilo de HTML para utilizar en los informes de Welvitia
    /// </summary>
    public class HTML
    {
        #region TextStyle

        /// <summary>
        /// Clamps the level into the valid h1–h6 range before building the tag, so Heading(0,
        /// "Total") gives "&lt;h1&gt;Total&lt;/h1&gt;" and Heading(9, "Total") gives
        /// "&lt;h6&gt;Total&lt;/h6&gt;".
        /// </summary>
        public static string Heading(int number, string content, string attributes = "")
        {
            if (number < 1)
            {
                number = 1;
            }
            else if (number > 6)
            {
                number = 6;
            }
            return Tag($"h{number}", attributes, content);
        }

        /// <summary>
        /// Unlike Heading, this does not clamp the level; pass the same number to HeadingEnd so the
        /// opening and closing tags match.
        /// </summary>
        public static string HeadingStart(int number, string attributes = "")
        {
            return TagStart($"h{number}", attributes);
        }

        public static string HeadingEnd(int number)
        {
            return TagEnd($"h{number}");
        }

        public static string Space()
        {
            return "&nbsp;";
        }

        /// <summary>
        /// Repeats the non-breaking space entity; zero gives an empty string and a negative count
        /// makes Enumerable.Repeat throw ArgumentOutOfRangeException.
        /// </summary>
        public static string Spaces(int number)
        {
            return string.Concat(Enumerable.Repeat(Space(), number));
        }

        /// <summary>
        /// Scans left to right and replaces each non-overlapping pair of spaces with a space plus a
        /// non-breaking space, so HTML does not collapse the run; "a   b" with three spaces becomes
        /// "a &amp;nbsp; b". A null content throws.
        /// </summary>
        public static string KeepSpaces(string content)
        {
            return content.Replace("  ", " " + Space());
        }

        /// <summary>
        /// The text-style wrappers insert content verbatim, so it can already hold nested markup:
        /// FontBold(FontItalic("x")) gives "&lt;b&gt;&lt;i&gt;x&lt;/i&gt;&lt;/b&gt;".
        /// </summary>
        public static string FontBold(string content)
        {
            return Tag("b", content);
        }

        public static string FontUnderline(string content)
        {
            return Tag("u", content);
        }

        public static string FontStrikethrough(string content)
        {
            return Tag("s", content);
        }

        public static string FontItalic(string content)
        {
            return Tag("i", content);
        }

        public static string FontSubscript(string content)
        {
            return Tag("sub", content);
        }

        public static string FontSuperscript(string content)
        {
            return Tag("sup", content);
        }

        #endregion TextStyle

        #region DivisionsAndLines

        /// <summary>
        /// Division, Paragraph and their Start/End forms share one pattern: the optional attributes
        /// string, for example from StyleAttribute, lands only inside the opening tag.
        /// </summary>
        public static string Division(string content, string attributes = "")
        {
            return Tag("div", attributes, content);
        }

        public static string DivisionStart(string attributes = "")
        {
            return TagStart("div", attributes);
        }

        public static string DivisionEnd()
        {
            return TagEnd("div");
        }

        public static string Paragraph(string content, string attributes = "")
        {
            return Tag("p", attributes, content);
        }

        public static string ParagraphStart(string attributes = "")
        {
            return TagStart("p", attributes);
        }

        public static string ParagraphEnd()
        {
            return TagEnd("p");
        }

        /// <summary>
        /// The line break and the horizontal rule are void elements, emitted self-closed with no
        /// content.
        /// </summary>
        public static string LineBreak()
        {
            return "<br />";
        }

        public static string LineHorizontal()
        {
            return "<hr />";
        }

        #endregion DivisionsAndLines

        #region IntegratedHTML

        /// <summary>
        /// Wraps content in a full document; styles become the body of a style element in head, and
        /// attributesBody goes on the opening body tag.
        /// </summary>
        public static string HtmlContent(string content, string styles = "", string attributesBody = "")
        {
            return HtmlStart(styles, attributesBody) + content + HtmlEnd();
        }

        /// <summary>
        /// The style element is always written, even when styles is empty, giving
        /// "&lt;style&gt;&lt;/style&gt;". The output ends with body still open, so HtmlEnd must
        /// follow whatever content is appended.
        /// </summary>
        public static string HtmlStart(string styles = "", string attributesBody = "")
        {
            return TagStart("html")
                   + TagStart("head")
                   + Tag("style", styles)
                   + TagEnd("head")
                   + TagStart("body", attributesBody);
        }

        /// <summary>
        /// Closes body and then html, the reverse of the order in which HtmlStart opened them.
        /// </summary>
        public static string HtmlEnd()
        {
            return TagEnd("body")
                     + TagEnd("html");
        }

        #endregion IntegratedHTML

        #region Hyperlink

        /// <summary>
        /// Rejects null, empty or whitespace text and the about:blank address in any letter case;
        /// anything else counts as a link, with no further format checks.
        /// </summary>
        public static bool IsLink(string link)
        {
            if (string.IsNullOrWhiteSpace(link) == false && link.ToLower() != "about:blank")
                return true;
            else
                return false;
        }

        /// <summary>
        /// The link is placed verbatim between double quotes in the href attribute.
        /// </summary>
        public static string Hyperlink(string text, string link)
        {
            return Tag("a", $"href=\"{link}\"", text);
        }

        /// <summary>
        /// Creación de un hipervínculo para utilizar en la aplicación Welvitia
        /// </summary>
        /// <param name="text">Texto visible en el hipervínculo</param>
        /// <param name="parameters">Parámetros a utilizar para la invocación desde el mismo HTML</param>
        /// <returns>Devuelve el HTML de la creación del hipervínculo con el protocolo welvitia para utilizar en la aplicación</returns>
        public static string HyperlinkWelvitia(string text, ParametersDictionary parameters)
        {
            // The parameters travel as JSON, percent-escaped so they fit in the href after the
            // welvitia: scheme; the receiver must unescape and deserialize them in that order.
            return Tag("a", $"href=\"{Formats.WELVITIA_PROTOCOL}{Uri.EscapeDataString(Serialization.JsonSerializeObject(parameters))}\"", text);
        }

        #endregion Hyperlink

        #region List

        /// <summary>
        /// ListStart and ListEnd must get the same flag, true for a numbered ol list and false for
        /// a bulleted ul list, or the closing tag will not match.
        /// </summary>
        public static string ListStart(bool ordered)
        {
            if (ordered)
            {
                return TagStart("ol");
            }
            else
            {
                return TagStart("ul");
            }
        }

        /// <summary>
        /// Each item is a complete li element, to be emitted between ListStart and ListEnd.
        /// </summary>
        public static string ListItem(string content)
        {
            return Tag("li", content);
        }

        public static string ListEnd(bool ordered)
        {
            if (ordered)
            {
                return TagEnd("ol");
            }
            else
            {
                return TagEnd("ul");
            }
        }

        #endregion List

        #region Table

        /// <summary>
        /// Tables are built in pieces: TableStart, then for each row TableRowStart, header or data
        /// cells and TableRowEnd, and finally TableEnd. Rows take no attributes.
        /// </summary>
        public static string TableStart(string attributes = "")
        {
            return TagStart("table", attributes);
        }

        public static string TableRowStart()
        {
            return TagStart("tr");
        }

        public static string TableRowEnd()
        {
            return TagEnd("tr");
        }

        /// <summary>
        /// Header cells produce th elements, while TableColumn, despite its name, produces td data
        /// cells; each accepts optional attributes such as a style.
        /// </summary>
        public static string TableColumnHeader(string content, string attributes = "")
        {
            return Tag("th", attributes, content);
        }

        public static string TableColumnHeaderStart(string attributes = "")
        {
            return TagStart("th", attributes);
        }

        public static string TableColumnHeaderEnd()
        {
            return TagEnd("th");
        }

        public static string TableColumn(string content, string attributes = "")
        {
            return Tag("td", attributes, content);
        }

        public static string TableColumnStart(string attributes = "")
        {
            return TagStart("td", attributes);
        }

        public static string TableColumnEnd()
        {
            return TagEnd("td");
        }

        public static string TableEnd()
        {
            return TagEnd("table");
        }

        #endregion Table

        #region CSS

        /// <summary>
        /// Member names are lowercase because Style writes ToString() of the chosen value straight
        /// into the CSS text-align property.
        /// </summary>
        public enum TextAlign
        {
            left,
            right,
            center,
            justify,
            inherit,
        }

        /// <summary>
        /// Appends a "property:value; " declaration for each non-empty argument in a fixed order,
        /// then customStyle as given. Style(fontSize: "12px", textAlign: TextAlign.center) returns
        /// "font-size:12px; text-align:center; ", and a call with no arguments returns an empty
        /// string.
        /// </summary>
        public static string Style(
                string font = "",
                string fontSize = "",
                string fontColor = "",
                TextAlign? textAlign = null,
                string width = "",
                string margin = "",
                string padding = "",
                string colorBackground = "",
                string customStyle = ""
            )
        {
            StringBuilder builder = new StringBuilder();
            if (string.IsNullOrEmpty(font) == false)
            {
                builder.Append($"font-family:{font}; ");
            }
            if (string.IsNullOrEmpty(fontSize) == false)
            {
                builder.Append($"font-size:{fontSize}; ");
            }
            if (string.IsNullOrEmpty(fontColor) == false)
            {
                builder.Append($"color:{fontColor}; ");
            }
            // ToString on the nullable yields the underlying member name, for example "center".
            if (textAlign.HasValue)
            {
                builder.Append($"text-align:{ textAlign.ToString()}; ");
            }
            if (string.IsNullOrEmpty(width) == false)
            {
                builder.Append($"width:{width.ToString()}; ");
            }
            if (string.IsNullOrEmpty(margin) == false)
            {
                builder.Append($"margin:{margin}; ");
            }
            if (string.IsNullOrEmpty(padding) == false)
            {
                builder.Append($"padding:{padding}; ");
            }
            if (string.IsNullOrEmpty(colorBackground) == false)
            {
                builder.Append($"background-color:{colorBackground}; ");
            }
            // customStyle is appended with no separator or check, so it should already hold
            // complete CSS declarations.
            builder.Append(customStyle);
            return builder.ToString();
        }

        /// <summary>
        /// Wraps the Style result in a style attribute, ready for any attributes parameter.
        /// Whitespace-only output becomes an empty string, so TagStart then writes a bare opening
        /// tag.
        /// </summary>
        public static string StyleAttribute(
                string font = "",
                string fontSize = "",
                string fontColor = "",
                TextAlign? textAlign = null,
                string width = "",
                string margin = "",
                string padding = "",
                string colorBackground = "",
                string customStyle = ""
            )
        {
            string style = Style(
                font,
                fontSize,
                fontColor,
                textAlign,
                width,
                margin,
                padding,
                colorBackground,
                customStyle);

            if (string.IsNullOrWhiteSpace(style) == false)
            {
                return $"style=\"{style}\"";
            }
            else
                return string.Empty;
        }

        /// <summary>
        /// Produces a CSS rule for body, meant for the styles argument of HtmlStart or HtmlContent.
        /// Margin is left out unless one is given, because Style skips empty values.
        /// </summary>
        public static string StyleBodyByDefault(
                string font = "Segoe UI", 
                string fontSize = "12", 
                string margin = "", 
                string padding = "5px;",
                string customStyle = "")
        {
            return @"body {" +
                       Style(
                           font: font,
                           fontSize: fontSize,
                           margin: margin,
                           padding: padding,
                           customStyle: customStyle
                       ) +
                     @"}";
        }

        #endregion CSS

        #region Utils

        /// <summary>
        /// The single-argument overloads pass an empty attribute string, which makes the
        /// two-argument form emit "&lt;p&gt;" rather than "&lt;p &gt;".
        /// </summary>
        private static string TagStart(string element)
        {
            return TagStart(element, string.Empty);
        }

        /// <summary>
        /// One space separates the attributes from the element name, so TagStart("td",
        /// "colspan=\"2\"") gives "&lt;td colspan=\"2\"&gt;".
        /// </summary>
        private static string TagStart(string element, string attributes)
        {
            if (string.IsNullOrEmpty(attributes))
            {
                return $"<{element}>";
            }
            else
            {
                return $"<{element} {attributes}>";
            }
        }

        private static string TagEnd(string element)
        {
            return $"</{element}>";
        }

        private static string Tag(string element, string value)
        {
            return Tag(element, string.Empty, value);
        }

        /// <summary>
        /// Joins the opening tag, the content and the closing tag; content and attributes go in
        /// without any encoding.
        /// </summary>
        private static string Tag(string element, string attributes, string value)
        {
            return TagStart(element, attributes) + value + TagEnd(element);
        }

        /// <summary>
        /// Desecapamos el código HTML
        /// </summary>
        /// <param name="html">Texto en formato HTML</param>
        /// <returns>Texto desecapado</returns>
        public static string ToText(string html)
        {
            return Strings.DecodeFromHtml(html);
        }

        #endregion Utils
    }
}
