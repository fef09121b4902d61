<?xml version="1.0" encoding="utf-8"?>
<!-- Anteprima HTML del documento salvato in DocumentBlobs.Content: ogni elemento con figli diventa
     un'intestazione, ogni elemento foglia una riga nome/valore. I valori degli elementi "Data..."
     nel formato dell'XML (yyyyMMdd o yyyyMMddHHmmss) sono mostrati come date tramite urn:myExt. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:ext="urn:myExt" exclude-result-prefixes="ext">
  <xsl:output method="html" encoding="utf-8" />

  <xsl:template match="/">
    <html>
      <head>
        <title>Prescrizione</title>
      </head>
      <body style="font-family: Arial; font-size: 10pt">
        <h3>Prescrizione</h3>
        <table border="1" cellspacing="0" cellpadding="3">
          <xsl:apply-templates select="*/*" />
        </table>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="*[*]">
    <tr>
      <th colspan="2" align="left"><xsl:value-of select="local-name()" /></th>
    </tr>
    <xsl:apply-templates select="*" />
  </xsl:template>

  <xsl:template match="*">
    <tr>
      <td><xsl:value-of select="local-name()" /></td>
      <td>
        <xsl:choose>
          <xsl:when test="starts-with(local-name(), 'Data') and string-length(.) = 14">
            <xsl:value-of select="ext:FormatDateTimeFromXmlToViewer(string(.))" />
          </xsl:when>
          <xsl:when test="starts-with(local-name(), 'Data') and string-length(.) = 8">
            <xsl:value-of select="ext:FormatDateNoTimeFromXmlToViewer(string(.))" />
          </xsl:when>
          <xsl:otherwise>
            <xsl:value-of select="." />
          </xsl:otherwise>
        </xsl:choose>
      </td>
    </tr>
  </xsl:template>
</xsl:stylesheet>
