<?xml version="1.0" encoding="UTF-8"?>
<!-- Cadena original del comprobante 3.0: "||", los valores de los atributos del comprobante en el orden
     del documento separados por "|", y "||". No entran sello, certificado, el Complemento ni la Addenda. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:cfd="http://www.sat.gob.mx/cfd/3">
  <xsl:output method="text" encoding="UTF-8"/>
  <xsl:template match="/">
    <xsl:text>||</xsl:text>
    <xsl:for-each select="cfd:Comprobante/descendant-or-self::cfd:*[not(ancestor-or-self::cfd:Complemento or ancestor-or-self::cfd:Addenda)]/@*[namespace-uri()='' and name()!='sello' and name()!='certificado']">
      <xsl:if test="position()!=1">|</xsl:if>
      <xsl:value-of select="normalize-space(.)"/>
    </xsl:for-each>
    <xsl:text>||</xsl:text>
  </xsl:template>
</xsl:stylesheet>
