/*
 * Helper class for CFDI XML text and values. It rebuilds and escapes XML text, strips Addenda
 * nodes, and reads TimbreFiscalDigital and other complement nodes from CFDI objects through their
 * comprobante30, comprobante32 and comprobante33 members. It also builds the QR query string,
 * checks an 18-digit account's control digit, and computes lower and upper bounds for amounts.
 * limpiarXml passes every attribute value and text node through limpiarAtributo, so all escaping
 * rules live in one method. removerDobleEspacio relies on limpiarEntidadesHtmlCo to encode
 * directional marks before collapsing spaces and to decode them afterwards. The 3.0/3.2 lookups
 * share complemento3x, while the 3.3 lookups walk the Complemento array directly.
 */
using CFDIClasico.Clases;
using CfdiEltavo.Sat;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;

namespace CfdiEltavo.Clases
{
    /// <summary>
    /// Holds no fields, so one instance can serve every call in any order.
    /// </summary>
    class Funciones
    {
        /// <summary>
        /// Rebuilds the document from the reader's element, text and end-element nodes only, so the
        /// declaration, comments, CDATA, processing instructions and whitespace between tags are
        /// dropped. An empty input returns String.Empty without parsing. Example: &lt;a x="1"&gt;,
        /// a newline and indent, &lt;b/&gt;, a newline, &lt;/a&gt; comes back as &lt;a
        /// x="1"&gt;&lt;b/&gt;&lt;/a&gt;.
        /// </summary>
        public String limpiarXml(String xml)
        {
            if (!xml.Equals(String.Empty))  
             {
              
            XmlTextReader reader = new XmlTextReader(new StringReader(xml));
            StringBuilder sb = new StringBuilder();
            while (reader.Read())
            {
                switch (reader.NodeType)
                {
                    case XmlNodeType.Element:
                        // The empty flag is captured here because MoveToNextAttribute below moves
                        // the reader onto attributes, where IsEmptyElement no longer describes the
                        // element.
                        bool sinClose = false;
                        if (reader.IsEmptyElement)
                        {
                            sinClose = true;
                        }
                        else { sinClose = false; }
                        // reader.Name is the qualified name, so prefixes such as cfdi: are kept,
                        // and xmlns declarations come through the attribute loop as ordinary
                        // attributes.
                        sb.Append("<" + reader.Name);
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                // Debug.WriteLine only runs in builds where DEBUG is defined.
                                System.Diagnostics.Debug.WriteLine(reader.Name.ToString() + "|" + reader.Value.ToString());
                                // Attribute values are escaped again with limpiarAtributo, because
                                // the reader has already resolved entities such as &amp; to plain
                                // characters.
                                sb.Append(' ' + reader.Name + '=' + '"' + limpiarAtributo(reader.Value.ToString()) + '"');
                            }
                        }
                        // An empty element such as <b/> produces no EndElement node, so it must be
                        // closed here with "/>"; any other element gets its closing tag from the
                        // EndElement case.
                        if (sinClose)
                        {
                            
                            sb.Append("/>");
                        }
                        else
                        {

                            sb.Append(">");
                        }
                        break;
                    case XmlNodeType.Text:
                        // Text is trimmed before escaping, so whitespace at the edges of element
                        // content is lost, e.g. <a> x </a> becomes <a>x</a>.
                        sb.Append(limpiarAtributo(reader.Value.ToString().Trim()));
                        break;
                    case XmlNodeType.EndElement:
                        sb.Append("</" + reader.Name + ">");
                        break;
                    case XmlNodeType.Attribute:

                        break;
                }

            }

           

            return sb.ToString();
             }
            else
            {
                return String.Empty;
            }
        }

        public String limpiarCo(String cadena)
        {
            StringBuilder sb = new StringBuilder();
            // Split keeps empty fields, so empty positions and the number of pipes survive.
            // Example: "||a |  b||" becomes "||a|b||".
            String[] leidoComo = cadena.Split('|');
            for (int i = 0; i < leidoComo.Length; i++)
            {
                
                // A field that starts or ends with a space is trimmed of all surrounding
                // whitespace; a field with a tab only at its edges is left as it is.
                if (leidoComo[i].ToString().StartsWith(' '.ToString()) || leidoComo[i].ToString().EndsWith(' '.ToString()))
                {
                    sb.Append(leidoComo[i].ToString().Trim());
                }
                else
                {

                    sb.Append(leidoComo[i].ToString());
                }
                // The separator goes between fields only, never after the last one.
                if (i != leidoComo.Length - 1)
                {
                    sb.Append("|");
                }
            }

            return sb.ToString();

        }

        /// <summary>
        /// With boolLimpiar true, the marks U+200E and U+200F become the numeric references
        /// &amp;#8206; and &amp;#8207;. With false, the references become the characters again, so
        /// a call with true followed by one with false restores the marks.
        /// </summary>
        public string limpiarEntidadesHtmlCo(String cadena, Boolean boolLimpiar)
        {

            if (boolLimpiar)
            {
                cadena = cadena.Replace('\u200E'.ToString(), "&#8206;");
                cadena = cadena.Replace('\u200F'.ToString(), "&#8207;");
            }
            else
            {
                cadena = cadena.Replace("&#8206;", '\u200E'.ToString());
                cadena = cadena.Replace("&#8207;", '\u200F'.ToString());
            }
            return cadena;
        }

        /// <summary>
        /// Escapes a raw string for use as XML text or as a quoted attribute value. It expects
        /// unescaped input, since an existing entity such as &amp;amp; would become &amp;amp;amp;.
        /// The ampersand is replaced before every rule that inserts entities, so the &amp; inside
        /// &amp;quot;, &amp;lt; or &amp;#209; is not escaped a second time.
        /// </summary>
        public String limpiarAtributo(String xml)
        {
            //Se eliminan caracteres inválidos en el XML

            //caracter nulo
            xml = xml.Replace('\0'.ToString(), "");
            //tabular
            xml = xml.Replace('\t'.ToString(), " ");
            //salto de linea
            xml = xml.Replace('\n'.ToString(), " ");
            //retorno de carro
            xml = xml.Replace('\r'.ToString(), " ");
            //símbolo: caracter &
            xml = xml.Replace('&'.ToString(), "&amp;");
            //símbolo: caracter "
            xml = xml.Replace('\"'.ToString(), "&quot;");
            //símbolo: caracter '
            xml = xml.Replace('\''.ToString(), "&apos;");

            //símbolo: espacio inseparable, http://www.unicode.org/charts/PDF/U0080.pdf
            xml = xml.Replace('\u00A0'.ToString(), "&#160;");




            //Se reemplazan los símbolos contemplados por el estándar XML 1.0 y caracteres del juego Latin-1
            //https://es.wikipedia.org/wiki/Latin-1
            xml = xml.Replace("<", "&lt;");
            xml = xml.Replace(">", "&gt;");
            // Each listed Latin-1 sign becomes a numeric reference equal to its code point, e.g.
            // "Año" becomes "A&#241;o"; characters not listed pass through unchanged.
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
            xml = xml.Replace("®", "&#174;");
            xml = xml.Replace("¯", "&#175;");
            xml = xml.Replace("°", "&#176;");
            xml = xml.Replace("±", "&#177;");
            xml = xml.Replace("²", "&#178;");
            xml = xml.Replace("³", "&#179;");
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

            return xml;
        }

        /// <summary>
        /// Parses the string and removes each direct child named addenda (any case, any prefix)
        /// from a top-level node named comprobante, then returns the re-serialized document.
        /// LoadXml throws XmlException on malformed input before anything is removed. Deeper
        /// addenda nodes, and documents whose root has another local name, come back with only
        /// serialization changes.
        /// </summary>
        public String removeAddenda(String xml)
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xml);
            if (!xml.Equals(null))
            {
                foreach (XmlNode comprobanteHijo in xmlDoc.ChildNodes)
                {
                    if (comprobanteHijo.LocalName.ToString().ToLower().Equals("comprobante"))
                    {
                        foreach (XmlNode abuelo in comprobanteHijo.ChildNodes)
                        {
                            switch (abuelo.LocalName.ToString().ToLower())
                            {
                                case "addenda": abuelo.ParentNode.RemoveChild(abuelo); break;
                            }
                        }
                    }
                }
            }
            return xmlDoc.InnerXml;
        }

        /// <summary>
        /// Collapses runs of spaces. Each pass replaces every pair with one space and the loop
        /// repeats until no pair is found, so four spaces become two, then one. The directional
        /// marks are held as references during the loop and turned back into characters before
        /// returning.
        /// </summary>
        public string removerDobleEspacio(string cadena)
        {
            Boolean encontroEspacios = true;
            while (encontroEspacios)
            {
                cadena = limpiarEntidadesHtmlCo(cadena, true);
                if (cadena.IndexOf(' '.ToString() + ' '.ToString()) > 0)
                {
                    encontroEspacios = true;
                    cadena = cadena.Replace(' '.ToString() + ' '.ToString(), ' '.ToString());
                }
                else
                {
                    encontroEspacios = false;
                }
            }

            cadena = limpiarEntidadesHtmlCo(cadena, false);
            return cadena;
        }

        /// <summary>
        /// Builds the query string
        /// ?re=&lt;emisor&gt;&amp;rr=&lt;receptor&gt;&amp;tt=&lt;total&gt;&amp;id=&lt;uuid&gt;. The
        /// total is parsed with the current culture and formatted with ten integer and six decimal
        /// digits, e.g. 1234.5 becomes 0000001234.500000. The comma replace turns a culture's
        /// decimal comma into a point. If parsing fails, the exception message is returned in place
        /// of the query string.
        /// </summary>
        public String generaQr(String rfcEmisor, String rfcReceptor, String strTotal, string strUuid)
        {
            String cadenaQr = String.Empty;
            try
            {
                cadenaQr = "?re=" + rfcEmisor
                    + "&rr=" + rfcReceptor
                    + "&tt=" + String.Format("{0:0000000000.000000}", Double.Parse(strTotal)).Replace(",", ".")
                    + "&id=" + strUuid;
                return cadenaQr;
            }
            catch (Exception exc)
            {
                return exc.Message.ToString().Trim();
            }
        }
        /*
        CF-0003 => Se define el método getTFD() devuelve un string, requiere de una instancia de la clase CFDI
            * y el nombre del atributo del TimbreFiscalDigital
        */
        //se enuncia el método getTFD con dos paramentros
        public String getTFD(CFDI cfdi, String atributo)
        {   //se inicializa string vacio
            String sReturn = string.Empty;
            // Every TimbreFiscalDigital node is visited without a break, so when several carry the
            // attribute, the last one wins. No node, or no such attribute, yields an empty string.
            XmlElement[] any = complemento3x(cfdi);
            // si los nodos del Complemento NO SON nulos
            if (any != null)
            {   // para cada uno de los nodos del Complemento, recorremos correspondiente al tamaño de la lista
                for (int i = 0; i < any.Length; i++)
                {   // si el nombre del nodo any(i),es igual a la cadena TimbreFiscalDigital
                    if (any[i].LocalName.Equals("TimbreFiscalDigital"))
                    {   //si el atributo del nodo any(i)
                        //no es nulo, se devuelve el valor
                        if (any[i].Attributes.GetNamedItem(atributo) != null)
                        {
                            sReturn = any[i].Attributes.GetNamedItem(atributo).Value;
                        }
                    }
                }
            }
            return sReturn;
        }

        /* CF-0004 */
        public int getTFD(CFDI cfdi)
        {
            String sReturn = string.Empty;
            int iNum = 0;
            // Counts TimbreFiscalDigital nodes among the Complemento children by exact,
            // case-sensitive local name, and returns 0 when there is no Complemento.
            XmlElement[] any = complemento3x(cfdi);
            if (any != null)
            {
                for (int i = 0; i < any.Length; i++)
                {
                    if (any[i].LocalName.Equals("TimbreFiscalDigital"))
                    {
                        iNum++;
                    }
                }
            }
            return iNum;
        }

        // The Complemento nodes of a 3.0 document (comprobante30) or a 3.2 one (comprobante32); null without them.
        XmlElement[] complemento3x(CFDI cfdi)
        {
            // comprobante30 takes precedence. When it is null, comprobante32 is dereferenced, so
            // one of the two must be set.
            return cfdi.comprobante30 != null ? cfdi.comprobante30.Complemento?.Any : cfdi.comprobante32.Complemento?.Any;
        }

        /// <summary>
        /// Returns the position in Complemento.Any of the last node with the given local name, and
        /// 0 when there is no match.
        /// </summary>
        public int getComplemento32(CFDI cfdi, string nombreComplemento)
        {
            int iNum = 0;
            if (cfdi.comprobante32.Complemento != null)
            {
                if (cfdi.comprobante32.Complemento.Any != null)
                {
                    for (int i = 0; i < cfdi.comprobante32.Complemento.Any.Length; i++)
                    {
                        if (cfdi.comprobante32.Complemento.Any[i].LocalName.Equals(nombreComplemento))
                        {
                            iNum = i;
                        }
                    }
                }
            }
            return iNum;
        }

        //se enuncia el método getTFD33 con un parametro
        public int getTFD33(CFDI cfdi)
        {   //se inicializa string vacio
            String sReturn = string.Empty;
            int iNum = 0;

            // Unlike the 3.2 variants, there is no null check on Any here.
            for (int i = 0; cfdi.comprobante33.Complemento != null && i < cfdi.comprobante33.Complemento.Length; i++)
            {
                // Counts across every Complemento entry, so two Complemento entries that each hold
                // a timbre give 2.
                for (int j = 0; j < cfdi.comprobante33.Complemento[i].Any.Length; j++)
                {
                    if (cfdi.comprobante33.Complemento[i].Any[j].LocalName.Equals("TimbreFiscalDigital"))
                    {
                        iNum++;
                    }
                }
            }
            return iNum;
        }

        /* CF-0005 */
        public String getTFD33(CFDI cfdi, String atributo)
        {   //se inicializa string vacio
            String sReturn = string.Empty;
            // Same scan as the counting overload; the last TimbreFiscalDigital that carries the
            // attribute supplies the value, and otherwise the result is empty.
            for (int i = 0; cfdi.comprobante33.Complemento != null && i < cfdi.comprobante33.Complemento.Length; i++)
            {
                for (int j = 0; j < cfdi.comprobante33.Complemento[i].Any.Length; j++)
                {
                    if (cfdi.comprobante33.Complemento[i].Any[j].LocalName.Equals("TimbreFiscalDigital"))
                    {
                        if (cfdi.comprobante33.Complemento[i].Any[j].Attributes.GetNamedItem(atributo) != null)
                        {
                            sReturn = cfdi.comprobante33.Complemento[i].Any[j].Attributes.GetNamedItem(atributo).Value;
                        }
                    }
                }
            }
            return sReturn;
        }

        //se enuncia el método getComplementoValorCFD32 con tres paramentros
        public String getComplementoValorCFD32(CFDI cfdi, String Complemento, String atributo)
        {   //se inicializa string vacio
            String sReturn = string.Empty;
            //si CFDI objeto comprobante32.Complemento NO ES nulo
            if (cfdi.comprobante32.Complemento != null)
            {   // CFDI objeto comprobante32.Complemento.Any NO ES nulo
                if (cfdi.comprobante32.Complemento.Any != null)
                {   // para cada uno de las CFDI objeto comprobante32.Complemento.Any, recorremos correspondiente al tamaño de la lista
                    for (int i = 0; i < cfdi.comprobante32.Complemento.Any.Length; i++)
                    {   // si el nombre del nodo de CFDI objeto comprobante32.Complemento.Any(i),es igual al complemento enviado
                        if (cfdi.comprobante32.Complemento.Any[i].LocalName.Equals(Complemento))
                        {   //si el atributo del nodo de CFDI objeto comprobante32.Complemento.Any(i)
                            //no es nulo, se devuelve el valor
                            if (cfdi.comprobante32.Complemento.Any[i].Attributes.GetNamedItem(atributo) != null)
                            {
                                sReturn = cfdi.comprobante32.Complemento.Any[i].Attributes.GetNamedItem(atributo).Value;
                                // The search stops at the first matching node that has the
                                // attribute; a matching node without it is skipped and the scan
                                // continues.
                                break;
                            }
                        }
                    }
                }
            }
            return sReturn;
        }


        /* CF-0070 */
        public String getComplementoValorCFD33(CFDI cfdi, String complemento, String atributo)
        {   //se inicializa string vacio
            String sReturn = string.Empty;

            if (cfdi.comprobante33.Complemento != null && cfdi.comprobante33.Complemento.Length > 0)
            {
                for (int i = 0; i < cfdi.comprobante33.Complemento.Length; i++)
                {
                    for (int j = 0; j < cfdi.comprobante33.Complemento[i].Any.Length; j++)
                    {
                        if (cfdi.comprobante33.Complemento[i].Any[j].LocalName.Equals(complemento))
                        {
                            if (cfdi.comprobante33.Complemento[i].Any[j].Attributes.GetNamedItem(atributo) != null)
                            {
                                sReturn = cfdi.comprobante33.Complemento[i].Any[j].Attributes.GetNamedItem(atributo).Value;
                                // break leaves only the inner loop over Any. A later Complemento
                                // entry with a match overwrites the value, so the result comes
                                // from the last entry that holds a matching node with the
                                // attribute.
                                break;
                            }
                        }
                    }
                }
            }
            return sReturn;
        }

        /* CF-0071 */
        public String getComplementoValorCFD33(CFDI cfdi, String complemento, String Elemento, String atributo)
        {   //se inicializa string vacio
            String sReturn = string.Empty;
            for (int i = 0; cfdi.comprobante33.Complemento != null && i < cfdi.comprobante33.Complemento.Length; i++)
            {
                for (int j = 0; j < cfdi.comprobante33.Complemento[i].Any.Length; j++)
                {
                    if (cfdi.comprobante33.Complemento[i].Any[j].LocalName.Equals(complemento))
                    {
                        // Only direct child nodes of the complement are searched. The last child
                        // named Elemento that has the attribute supplies the value, so with two
                        // matching children the second one's value is returned.
                        foreach (XmlNode elementoHijo in cfdi.comprobante33.Complemento[i].Any[j].ChildNodes)
                        {
                            if (elementoHijo.LocalName.Equals(Elemento))
                            {
                                if(elementoHijo.Attributes.GetNamedItem(atributo)!= null )
                                 {
                                    sReturn = elementoHijo.Attributes.GetNamedItem(atributo).Value;
                                 }
                            }
                        }
                    }
                }
            }
            return sReturn;
        }


        /* CF-0006 */
        public String[] getComplemento33(CFDI cfdi, String nombreComplemento)
        {
            // Each hit is recorded as "i,j", the index into Complemento and then into that entry's
            // Any, e.g. "0,2" for the third node of the first Complemento. No hit gives an empty
            // array.
            List<String> detectado = new List<String>();
            for (int i = 0; cfdi.comprobante33.Complemento != null && i < cfdi.comprobante33.Complemento.Length; i++)
            {
                for (int j = 0; j < cfdi.comprobante33.Complemento[i].Any.Length; j++)
                {
                    if (cfdi.comprobante33.Complemento[i].Any[j].LocalName.Equals(nombreComplemento))
                    {
                        detectado.Add(i + "," + j);

                    }
                }
            }
            return detectado.ToArray();
        }

        /// <summary>
        /// Checks an 18-character account number whose last character is its control digit. Returns
        /// true when the computed digit matches; otherwise it returns false and puts the reason in
        /// strResultado.
        /// </summary>
        public bool DigitoControl(String strClabe, out string strResultado)
        {
            strResultado = string.Empty;
            bool datoCuenta = true;
            // Weights for the 17 leading digits, repeating 3, 7, 1 from the left.
            String strPesos = "37137137137137137";
            int digitoControl = 0;
            String sumatoria = string.Empty;
            String multi = string.Empty;
            int digitoV = 0;

            // Any other length returns false at once, without parsing.
            if (!strClabe.Length.Equals(18))
            {
                strResultado = "La cuenta clabe no cumple con la longitud. ";
                datoCuenta = false;
            }
            else
            {
                // The last of the 18 characters is the expected check digit, and the first 17 are
                // weighted. A non-digit here is caught by the try block.
                try
                {
                    digitoV = int.Parse(strClabe.ToString().Substring(strClabe.ToString().Length - 1, 1));
                    strClabe = strClabe.ToString().Substring(0, 17);
                    for (int i = 0; i < strClabe.Length; i++)
                    {
                        // Only the units digit of each product is kept. Example: digit 9 at index
                        // 1 times weight 7 gives 63, which contributes 3. Products are at most 63,
                        // so two characters is the only longer case.
                        sumatoria = (int.Parse(strClabe.Substring(i, 1)) * int.Parse(strPesos.Substring(i, 1))).ToString();
                        if (sumatoria.Length.Equals(2))
                        {

                            multi += sumatoria.Substring(1, 1);
                        }
                        else
                        {
                            multi += sumatoria;
                        }
                    }
                    int sumaFinal = 0;
                    for (int i = 0; i < multi.Length; i++)
                    {
                        // The kept units digits are summed one by one.
                        sumaFinal += int.Parse(multi.Substring(i, 1));
                    }

                    // The control digit is 10 minus the units digit of the sum, with % 10 mapping
                    // 10 to 0. Example: for the leading digits 00000000000000001, index 16 has
                    // weight 7, so the sum is 7 and the control digit is 3, which makes
                    // 000000000000000013 pass.
                    digitoControl = (10 - (int.Parse(sumaFinal.ToString().Substring(sumaFinal.ToString().Length - 1, 1)))) % 10;


                }
                catch (Exception exc)
                {
                    // A non-digit makes int.Parse throw. The message has its quotes and line
                    // breaks removed, and any inner message is appended after <br>.
                    strResultado = exc.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "")
                        + (exc.InnerException != null ? "<br>" + exc.InnerException.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "") : "");
                    datoCuenta = false;
                }
                // This comparison also runs after a caught exception, so when the two digits
                // differ its message can replace the exception text; the result stays false either
                // way.
                if (!digitoV.Equals(digitoControl))
                {
                    strResultado = "El digito de control no es correcto.";
                    datoCuenta = false;
                }

            }
            return datoCuenta;
        }

        //se enuncia el método existeComplementoCFD33 con dos paramentros
        public Boolean existeComplementoCFD33(CFDI cfdi,String complemento)
        {   //se inicializa Boolean 
            // The scan keeps going after a hit; the result is true if any node in any Complemento
            // entry has the given local name.
            Boolean bResultado=false;
             for (int i = 0; cfdi.comprobante33.Complemento != null && i < cfdi.comprobante33.Complemento.Length; i++)
             {   // recorremos Length objeto comprobante33.Complemento.Any(i), objeto comprobante33
                for (int j = 0; j < cfdi.comprobante33.Complemento[i].Any.Length; j++)
                {    // si el nombre del nodo de CFDI objeto comprobante33.Complemento.Any(i) es igual a el complemento enviado
                    if (cfdi.comprobante33.Complemento[i].Any[j].LocalName.Equals(complemento))
                    {   // el resultado es verdadero
                        bResultado = true;
                    }
                }
             }
            return bResultado;
        }

        public Boolean existeComplementoConceptoCFD33(CFDI cfdi, String complemento)
        {   //se inicializa Boolean 
            // Looks at the ComplementoConcepto of each Concepto rather than the document-level
            // Complemento. The result is true when any concept carries a node with the given local
            // name.
            Boolean bResultado = false;
            for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
            {   // el complemento concepto de la instansia; es diferente de nulo
                if (cfdi.comprobante33.Conceptos[i].ComplementoConcepto != null)
                {   // recorremos  el complemento concepto de la instansia; .Any(i),
                    for (int j = 0; j < cfdi.comprobante33.Conceptos[i].ComplementoConcepto.Any.Length; j++)
                    {   // si el nombre del nodo de CFDI objeto comprobante33.ComplementoConcepto.Any(i) es igual a el complemento enviado
                        if (cfdi.comprobante33.Conceptos[i].ComplementoConcepto.Any[j].LocalName.Equals(complemento))
                        {   // el resultado es verdadero
                            bResultado = true;
                        }
                    }
                }
            }
            return bResultado;
        }

        /// <summary>
        /// Lower bound of a product. Each factor is reduced by half of 10^n, where a negative n
        /// gives half a unit of the last decimal place, and the product is truncated to
        /// |decCantDeciAtributo| decimals. The optional exponent defaults to 0, which subtracts
        /// 0.5. Example: (2, 3, -1, -1, 2) gives 1.95 × 2.95 = 5.7525, truncated to 5.75.
        /// </summary>
        public decimal getLimiteInferior(decimal decCantidad, decimal decValorUnitario, int decCantDeciCantidad
                                         , int decCantDeciValorUnitario = 0, int decCantDeciAtributo = 0)
        {
            decimal decResult = 0.0M;
            decResult = (decCantidad - (((decimal)Math.Pow(10, decCantDeciCantidad)) / 2.0M))
                * (decValorUnitario - (((decimal)Math.Pow(10, decCantDeciValorUnitario)) / 2.0M));
            decResult = Math.Truncate(((decimal)Math.Pow(10, Math.Abs(decCantDeciAtributo))) * decResult) 
                        / ((decimal)Math.Pow(10, Math.Abs(decCantDeciAtributo)));
            return decResult;
        }

        /// <summary>
        /// Upper bound of a product. Each factor is raised by half of 10^n less 10^-12, so the
        /// factor stays just below the exact half unit. The product is then rounded up to
        /// |decCantDeciAtributo| decimals.
        /// </summary>
        public decimal getLimiteSuperior(decimal decCantidad, decimal decValorUnitario, int decCantDeciCantidad
                                         , int decCantDeciValorUnitario = 0, int decCantDeciAtributo = 0)
        {
            decimal decResult = 0.0M, decAux = 0.0M; ;
            decResult = (decCantidad + (((decimal)Math.Pow(10, decCantDeciCantidad)) / 2.0M) - ((decimal)Math.Pow(10, -12)))
                * (decValorUnitario + (((decimal)Math.Pow(10, decCantDeciValorUnitario)) / 2.0M) - ((decimal)Math.Pow(10, -12)));
            // decAux is the fractional part left after scaling to the target decimals. Below 0.5
            // it is lifted to exactly 0.5, so the away-from-zero rounding moves the value up; even
            // an exact 6.25 becomes 6.26. Example: (2, 3, -1, -1, 2) gives just under 6.2525,
            // scaled to about 625.25, which is lifted to 6.255 and rounded to 6.26.
            decAux = ((decimal)decResult * ((decimal)Math.Pow(10.0, Math.Abs(decCantDeciAtributo))))
                - ((long)(decResult * ((long)Math.Pow(10.0, Math.Abs(decCantDeciAtributo)))));
            if (decAux < 0.5M)
            {
                decAux = 0.5M - decAux;
                decAux = ((decAux / ((decimal)Math.Pow(10.0, Math.Abs(decCantDeciAtributo)))));
                decResult = decResult + decAux;
            }
            decResult = Math.Round(decResult, Math.Abs(decCantDeciAtributo),MidpointRounding.AwayFromZero);
            return decResult;
        }

        /// <summary>
        /// Lower bound of a tax amount. Base is reduced by half of 10^cantDecimalesBase, multiplied
        /// by TasaOCuota and truncated to |cantDecimalesImporte| decimals. Example: base 100, rate
        /// 0.16, base exponent -2 and 2 decimals give 99.995 × 0.16 = 15.9992, truncated to 15.99.
        /// </summary>
        public decimal getImpuestosLimiteInferior(decimal Base, decimal TasaOCuota, int cantDecimalesImporte, int cantDecimalesBase)
        {
            decimal decResult = 0.0M;
            decResult = (Base - (((decimal)Math.Pow(10, cantDecimalesBase)) / 2.0M))
                * TasaOCuota;
            decResult = Math.Truncate(((decimal)Math.Pow(10, Math.Abs(cantDecimalesImporte))) * decResult)
                        / ((decimal)Math.Pow(10, Math.Abs(cantDecimalesImporte)));
            return decResult;
        }

        /// <summary>
        /// Applies the same lift-and-round as getLimiteSuperior to (Base + half unit − 10^-12) ×
        /// TasaOCuota. Example: base 100, rate 0.16, exponent -2 and 2 decimals give about 16.0008.
        /// The scaled fraction 0.08 is lifted to 0.5, giving 16.005, which rounds to 16.01.
        /// </summary>
        public decimal getImpuestosLimiteSuperior(decimal Base, decimal TasaOCuota, int cantDecimalesImporte, int cantDecimalesBase)
        {
            decimal decResult = 0.0M, decAux = 0.0M; ;
            decResult = (Base + (((decimal)Math.Pow(10, cantDecimalesBase)) / 2.0M - ((decimal)Math.Pow(10, -12))) ) * TasaOCuota;
            decAux = ((decimal)decResult * ((decimal)Math.Pow(10.0, Math.Abs(cantDecimalesImporte))))
                - ((long)(decResult * ((long)Math.Pow(10.0, Math.Abs(cantDecimalesImporte)))));
            if (decAux < 0.5M)
            {
                decAux = 0.5M - decAux;
                decAux = ((decAux / ((decimal)Math.Pow(10.0, Math.Abs(cantDecimalesImporte)))));
                decResult = decResult + decAux;
            }
            decResult = Math.Round(decResult, Math.Abs(cantDecimalesImporte), MidpointRounding.AwayFromZero);
            return decResult;
        }

        /// <summary>
        /// Each listed code returns the decimal shown in its case. Any other string, including
        /// null, returns 0, the same as Item0000000.
        /// </summary>
        public decimal getDecimalTraslados(String strValor)
        {
            decimal decValorU = 0.000000M;
            switch (strValor)
            {
                case "Item0000000":
                    decValorU = 0.000000M;
                    break;
                case "Item0160000":
                    decValorU = 0.160000M;
                    break;
                case "Item0265000":
                    decValorU = 0.265000M;
                    break;
                case "Item0300000":
                    decValorU = 0.300000M;
                    break;
                case "Item0530000":
                    decValorU = 0.530000M;
                    break;
                case "Item0500000":
                    decValorU = 0.500000M;
                    break;
                case "Item1600000":
                    decValorU = 1.600000M;
                    break;
                case "Item0304000":
                    decValorU = 0.304000M;
                    break;
                case "Item0350000":
                    decValorU = 0.350000M;
                    break;
                case "Item0059100":
                    decValorU = 0.059100M;
                    break;
                case "Item3000000":
                    decValorU = 3.000000M;
                    break;
                case "Item0298800":
                    decValorU = 0.298800M;
                    break;
            }
            return decValorU;
        }

        /// <summary>
        /// Rounds half away from zero, e.g. 2.345 at 2 decimals gives 2.35 where banker's rounding
        /// would give 2.34. A decimals count outside 0 to 28 makes Math.Round throw, and the amount
        /// is then returned unrounded.
        /// </summary>
        public decimal getRedondeo(decimal decMonto, int intDecimales)
        {
            try
            {
                decMonto = Math.Round(decMonto, intDecimales, MidpointRounding.AwayFromZero);
            }
            catch (Exception)
            {
                return decMonto;
            }
            return decMonto;
        }

        /// <summary>
        /// Truncates toward zero to |intDecimales| decimals by scaling, truncating and scaling
        /// back, e.g. 2.349 gives 2.34 and -2.349 gives -2.34. If the scaling overflows decimal,
        /// the input is returned unchanged.
        /// </summary>
        public decimal getCorte(decimal decMonto, int intDecimales)
        {
            try
            {

                decMonto =Math.Truncate(((decimal)Math.Pow(10, Math.Abs(intDecimales))) * decMonto)
                        / ((decimal)Math.Pow(10, Math.Abs(intDecimales)));
            }
            catch (Exception)
            {
                return decMonto;
            }
            return decMonto;
        }

        /// <summary>
        /// Returns true only for the 28 three-letter codes listed. Matching is exact and
        /// case-sensitive, so "deu" or null gives false.
        /// </summary>
        public bool validaUnionEuropea(String pais)
        {
            bool isUnionEuropea = false;
            switch (pais)
            {
                case "DEU":
                    isUnionEuropea = true;
                    break;
                case "AUT":
                    isUnionEuropea = true;
                    break;
                case "BEL":
                    isUnionEuropea = true;
                    break;
                case "BGR":
                    isUnionEuropea = true;
                    break;
                case "CYP":
                    isUnionEuropea = true;
                    break;
                case "HRV":
                    isUnionEuropea = true;
                    break;
                case "DNK":
                    isUnionEuropea = true;
                    break;
                case "SVK":
                    isUnionEuropea = true;
                    break;
                case "SVN":
                    isUnionEuropea = true;
                    break;
                case "ESP":
                    isUnionEuropea = true;
                    break;
                case "EST":
                    isUnionEuropea = true;
                    break;
                case "FIN":
                    isUnionEuropea = true;
                    break;
                case "FRA":
                    isUnionEuropea = true;
                    break;
                case "GRC":
                    isUnionEuropea = true;
                    break;
                case "HUN":
                    isUnionEuropea = true;
                    break;
                case "IRL":
                    isUnionEuropea = true;
                    break;
                case "ITA":
                    isUnionEuropea = true;
                    break;
                case "LVA":
                    isUnionEuropea = true;
                    break;
                case "LTU":
                    isUnionEuropea = true;
                    break;
                case "LUX":
                    isUnionEuropea = true;
                    break;
                case "MLT":
                    isUnionEuropea = true;
                    break;
                case "NLD":
                    isUnionEuropea = true;
                    break;
                case "POL":
                    isUnionEuropea = true;
                    break;
                case "PRT":
                    isUnionEuropea = true;
                    break;
                case "GBR":
                    isUnionEuropea = true;
                    break;
                case "CZE":
                    isUnionEuropea = true;
                    break;
                case "ROU":
                    isUnionEuropea = true;
                    break;
                case "SWE":
                    isUnionEuropea = true;
                    break;

            }
            return isUnionEuropea;
        }
    }
}
