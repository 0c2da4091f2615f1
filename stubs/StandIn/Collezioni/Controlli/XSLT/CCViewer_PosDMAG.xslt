<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: HTML view of the agency's answer on the agricultural positions (CarContrDMAG.xml), one table row per CIDA and period with its outcome. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="no"/>
  <xsl:variable name="colonne" select="'CIDA AnnoMeseDenuncia CodiceISTATAzienda CodiceProgressivoAzienda TipoDitta1 TipoDitta2 CodiceFiscale Esito MotivoErrore '"/>

  <xsl:template match="/">
    <html>
      <head><title>Posizioni agricole</title></head>
      <body>
        <h2>Posizioni agricole</h2>
        <table border="1">
          <tr>
            <xsl:call-template name="celle">
              <xsl:with-param name="resto" select="$colonne"/>
            </xsl:call-template>
          </tr>
          <xsl:for-each select="*/PosDMAGCC">
            <tr>
              <xsl:call-template name="celle">
                <xsl:with-param name="resto" select="$colonne"/>
                <xsl:with-param name="dati" select="."/>
              </xsl:call-template>
            </tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>

  <!-- One cell per name in resto: a heading with the name, or the value in dati. -->
  <xsl:template name="celle">
    <xsl:param name="resto"/>
    <xsl:param name="dati"/>
    <xsl:variable name="nome" select="substring-before($resto, ' ')"/>
    <xsl:choose>
      <xsl:when test="$dati"><td><xsl:value-of select="$dati/*[local-name() = $nome]"/></td></xsl:when>
      <xsl:otherwise><th><xsl:value-of select="$nome"/></th></xsl:otherwise>
    </xsl:choose>
    <xsl:if test="substring-after($resto, ' ')">
      <xsl:call-template name="celle">
        <xsl:with-param name="resto" select="substring-after($resto, ' ')"/>
        <xsl:with-param name="dati" select="$dati"/>
      </xsl:call-template>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
