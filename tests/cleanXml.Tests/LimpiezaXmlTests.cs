/*
 * xUnit tests asserting that limpiezaXml turns reserved characters and non-ASCII letters into
 * entity or numeric references, both in single attribute values and across a whole document.
 */
using cleanXml;
using Xunit;

namespace cleanXml.Tests
{
    public class LimpiezaXmlTests
    {
        [Fact]
        public void LimpiarAtributoEscapaReservadosYLatin1()
        {
            var limpieza = new limpiezaXml();
            Assert.Equal("A&#241;o &amp; &quot;x&quot; &apos;y&apos; &lt;a&gt;",
                limpieza.limpiarAtributo("Año & \"x\" 'y' <a>"));
            Assert.Equal("&#8220;z&#8221; &#8217;", limpieza.limpiarAtributo("“z” ’"));
            // A null attribute value is expected to give an empty string, not an exception.
            Assert.Equal("", limpieza.limpiarAtributo(null));
        }

        [Fact]
        public void LimpiarXmlReescribeAtributosYTexto()
        {
            var limpieza = new limpiezaXml();
            string xml = "<?xml version=\"1.0\"?>\n<a x='1 &amp; ñ'>\n  <b y=\"2\"/>texto &lt; ñ<!-- c --></a>";
            // The expected output has no declaration, no comment and no whitespace between tags,
            // and single-quoted attributes come back double-quoted.
            Assert.Equal("<a x=\"1 &amp; &#241;\"><b y=\"2\"/>texto &lt; &#241;</a>", limpieza.limpiarXml(xml));
        }
    }
}
