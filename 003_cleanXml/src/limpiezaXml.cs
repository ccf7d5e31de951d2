/*
 * Rebuilds an XML string node by node and re-escapes its attribute values and text. limpiarXml
 * reads the input with XmlTextReader and writes back only start tags, attributes, text and end
 * tags. Every attribute value and text node goes through limpiarAtributo. That method removes NUL
 * characters, turns tabs and line breaks into spaces, escapes ampersands, quotes and angle
 * brackets, and rewrites many non-ASCII characters as numeric character references. Other node
 * types are dropped from the output, including the declaration, comments, CDATA, processing
 * instructions and whitespace-only nodes. The class keeps no state, so the two methods can be
 * called in any order.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml;

namespace cleanXml
{
    public class limpiezaXml
    {
        /// <summary>
        /// Limpiar un atributo removiendo los caracteres extraños y los que están en HTML
        /// </summary>
        /// <param name="xml">Atributo a limpiar</param>
        /// <returns>resultado de la limpieza</returns> 
        public String limpiarAtributo(String xml)
        {
            // Null and empty input both return an empty string, so this method never throws on a
            // missing value.
            if (string.IsNullOrEmpty(xml))
            {
                return string.Empty;
            }
            else
            {
                // NUL characters are removed outright rather than replaced.
                xml = xml.Replace('\0'.ToString(), "");
                // Each tab, line feed or carriage return becomes one space, so "a\r\nb" becomes "a
                // b" with two spaces.
                xml = xml.Replace("\t", " ");
                xml = xml.Replace("\n", " ");
                xml = xml.Replace("\r", " ");
                // Ampersands are escaped before any entity is inserted. Every later replacement
                // adds text that starts with "&", so moving this line down would turn "&#241;"
                // into "&amp;#241;".
                xml = xml.Replace("&", "&amp;");
                xml = xml.Replace("\"", "&quot;");
		// Apostrophes are escaped as well as double quotes, so the value also fits inside
		// single-quoted attributes.
		xml = xml.Replace("'", "&apos;");
                // Each of these lines replaces one character with a decimal reference equal to its
                // code point; for example "ñ" (U+00F1, 241) becomes &#241;. Each Replace scans the
                // whole string again, so the cost grows with the number of lines times the input
                // length. The inserted references contain only "&", "#", digits and ";", so no
                // later replacement can match inside them.
                xml = xml.Replace("\u009F", "&#159;");
                xml = xml.Replace("\u009D", "&#157;");
                xml = xml.Replace("\u00A0", "&#160;");
                xml = xml.Replace("¡", "&#161;");
                xml = xml.Replace("’", "&#8217;");
                xml = xml.Replace("“", "&#8220;");
                xml = xml.Replace("”", "&#8221;");
                xml = xml.Replace("¢", "&#162;");
                xml = xml.Replace("£", "&#163;");
                xml = xml.Replace("¤", "&#164;");
                xml = xml.Replace("¥", "&#165;");
                xml = xml.Replace("¦", "&#166;");
                xml = xml.Replace("§", "&#167;");
                xml = xml.Replace("¨", "&#168;");
                xml = xml.Replace("©", "&#169;");
                xml = xml.Replace("ª", "&#170;");
                xml = xml.Replace("«", "&#171;");
                xml = xml.Replace("¬", "&#172;");
                xml = xml.Replace("\u00AD", "&#173;");
                xml = xml.Replace("®", "&#174;");
                xml = xml.Replace("¯", "&#175;");
                xml = xml.Replace("°", "&#176;");
                xml = xml.Replace("±", "&#177;");
                xml = xml.Replace("²", "&#178;");
                xml = xml.Replace("³", "&#179;");
                xml = xml.Replace("´", "&#180;");
                xml = xml.Replace("µ", "&#181;");
                xml = xml.Replace("¶", "&#182;");
                xml = xml.Replace("·", "&#183;");
                xml = xml.Replace("¹", "&#185;");
                xml = xml.Replace("º", "&#186;");
                xml = xml.Replace("»", "&#187;");
                xml = xml.Replace("¼", "&#188;");
                xml = xml.Replace("½", "&#189;");
                xml = xml.Replace("¾", "&#190;");
                xml = xml.Replace("À", "&#192;");
                xml = xml.Replace("Á", "&#193;");
                xml = xml.Replace("Â", "&#194;");
                xml = xml.Replace("Ã", "&#195;");
                xml = xml.Replace("Ä", "&#196;");
                xml = xml.Replace("Å", "&#197;");
                xml = xml.Replace("Æ", "&#198;");
                xml = xml.Replace("Ç", "&#199;");
                xml = xml.Replace("È", "&#200;");
                xml = xml.Replace("É", "&#201;");
                xml = xml.Replace("Ê", "&#202;");
                xml = xml.Replace("Ë", "&#203;");
                xml = xml.Replace("Ì", "&#204;");
                xml = xml.Replace("Í", "&#205;");
                xml = xml.Replace("Î", "&#206;");
                xml = xml.Replace("Ï", "&#207;");
                xml = xml.Replace("Ð", "&#208;");
                xml = xml.Replace("Ñ", "&#209;");
                xml = xml.Replace("Ò", "&#210;");
                xml = xml.Replace("Ó", "&#211;");
                xml = xml.Replace("Ô", "&#212;");
                xml = xml.Replace("Õ", "&#213;");
                xml = xml.Replace("Ö", "&#214;");
                xml = xml.Replace("×", "&#215;");
                xml = xml.Replace("Ø", "&#216;");
                xml = xml.Replace("Ù", "&#217;");
                xml = xml.Replace("Ú", "&#218;");
                xml = xml.Replace("Û", "&#219;");
                xml = xml.Replace("Ü", "&#220;");
                xml = xml.Replace("Ý", "&#221;");
                xml = xml.Replace("Þ", "&#222;");
                xml = xml.Replace("ß", "&#223;");
                xml = xml.Replace("à", "&#224;");
                xml = xml.Replace("á", "&#225;");
                xml = xml.Replace("á", "&#225;");
                xml = xml.Replace("â", "&#226;");
                xml = xml.Replace("ã", "&#227;");
                xml = xml.Replace("ä", "&#228;");
                xml = xml.Replace("å", "&#229;");
                xml = xml.Replace("æ", "&#230;");
                xml = xml.Replace("ç", "&#231;");
                xml = xml.Replace("è", "&#232;");
                xml = xml.Replace("é", "&#233;");
                xml = xml.Replace("ê", "&#234;");
                xml = xml.Replace("ë", "&#235;");
                xml = xml.Replace("ì", "&#236;");
                xml = xml.Replace("í", "&#237;");
                xml = xml.Replace("î", "&#238;");
                xml = xml.Replace("ï", "&#239;");
                xml = xml.Replace("ð", "&#240;");
                xml = xml.Replace("ñ", "&#241;");
                xml = xml.Replace("ò", "&#242;");
                xml = xml.Replace("ó", "&#243;");
                xml = xml.Replace("ô", "&#244;");
                xml = xml.Replace("õ", "&#245;");
                xml = xml.Replace("ö", "&#246;");
                xml = xml.Replace("÷", "&#247;");
                xml = xml.Replace("ø", "&#248;");
                xml = xml.Replace("ù", "&#249;");
                xml = xml.Replace("ú", "&#250;");
                xml = xml.Replace("û", "&#251;");
                xml = xml.Replace("ü", "&#252;");
                xml = xml.Replace("ý", "&#253;");
                xml = xml.Replace("þ", "&#254;");
                xml = xml.Replace("ÿ", "&#255;");
                xml = xml.Replace("‚", "&#8218;");
                // Angle brackets in the value become entities, so markup passed in as text stays
                // literal; "<b>" becomes "&lt;b&gt;".
                xml = xml.Replace("<", "&lt;");
		xml = xml.Replace(">", "&gt;");
                 xml = xml.Replace("> <", "><");
                xml = xml.Replace("\" =", "=");
                xml = xml.Replace("= \"", "=\"");
                // These replacements come after the angle-bracket step, but their order does not
                // matter, because none of the inserted references contains "<" or ">".
                xml = xml.Replace("–", "&#8211;");
                xml = xml.Replace("•", "&#8226;");
                xml = xml.Replace("™", "&#8482;");
                xml = xml.Replace("¿", "&#191;");

                // The worked example "Año & \"x\"" returns A&#241;o &amp; &quot;x&quot;.
                return xml;
            }
        }

        /// <summary>
        /// Limpiar el fichero XML, removiendo los espacios en blanco, tabuladores y retornos de carro de las etiquetas
        /// atributos y valores
        /// </summary>
        /// <param name="xml">documento XML</param>
        /// <returns>Documento XML con las modificaciones establecidas</returns>
        public string limpiarXml(string xml)
        {
            // A null argument is not handled here, unlike limpiarAtributo, because Equals is
            // called on it. An empty string skips parsing and returns an empty string.
            if (!xml.Equals(string.Empty))
            {
                XmlTextReader reader = new XmlTextReader(new System.IO.StringReader(xml));
                // With no resolver, the reader does not fetch external resources such as DTDs
                // referenced by the input.
                reader.XmlResolver = null;
                StringBuilder sb = new StringBuilder();
                // Nodes are visited in document order and written to sb as they arrive. Malformed
                // input makes Read throw an XmlException, which propagates out of this method, and
                // the partly built output is discarded.
                while (reader.Read())
                {
                    switch (reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            // The flag is read before walking the attributes. After
                            // MoveToNextAttribute the reader sits on an attribute node, and
                            // IsEmptyElement would then report false.
                            bool isEmpty = false;
                            if (reader.IsEmptyElement)
                            {
                                isEmpty = true;
                            }
                            else
                            {
                                isEmpty = false;
                            }
                            // reader.Name includes any prefix, and namespace declarations are read
                            // as ordinary attributes. Prefixes and xmlns attributes are therefore
                            // copied through unchanged.
                            sb.Append("<" + reader.Name);
                            if (reader.HasAttributes)
                            {
                                while (reader.MoveToNextAttribute())
                                {
                                    // The reader returns the attribute value with entities already
                                    // decoded, so it must be escaped again. Escaping turns any
                                    // double quote into &quot;, which keeps the value safe inside
                                    // the double quotes added here.
                                    sb.Append(" " + reader.Name + "=" + '"' + limpiarAtributo(reader.Value.ToString()) + '"');
                                }
                            }
                            // A self-closing element is written as "<x/>". The reader produces no
                            // EndElement node for it, so nothing else closes it.
                            if (isEmpty)
                                sb.Append("/>");
                            else
                                sb.Append(">");
                            break;

                        // Whitespace-only nodes and CDATA sections are not matched by any case, so
                        // indentation between elements disappears from the result.
                        case XmlNodeType.Text:
                            // Text uses the same escaping as attribute values. For example, the
                            // text a<b & ñ becomes a&lt;b &amp; &#241;.
                            sb.Append(limpiarAtributo(reader.Value.ToString()));
                            break;

                        // End tags are written with the name only, matching the start tag written
                        // earlier for the same element.
                        case XmlNodeType.EndElement:
                            sb.Append("</" + reader.Name + ">");
                            break;
                    }
                }
                // The result has no XML declaration and no comments, because those node types have
                // no case in the switch.
                return sb.ToString();
            }
            else
            {
                return string.Empty;
            }
        }
    }
}
