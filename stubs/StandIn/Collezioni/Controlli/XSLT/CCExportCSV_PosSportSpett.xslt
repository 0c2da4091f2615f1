<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: CSV export of the agency's answer on the sport and entertainment positions (CarContrEnpals.xml), one line per position and period, fields quoted and separated by List_Separator. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:param name="List_Separator" select="';'"/>
  <xsl:variable name="colonne" select="'CodiceGruppo NumeroAttivita Periodo Denominazione CodiceFiscale '"/>

  <xsl:template match="/">
    <xsl:call-template name="riga">
      <xsl:with-param name="resto" select="$colonne"/>
    </xsl:call-template>
    <xsl:for-each select="*/PosSportSpet">
      <xsl:call-template name="riga">
        <xsl:with-param name="resto" select="$colonne"/>
        <xsl:with-param name="dati" select="."/>
      </xsl:call-template>
    </xsl:for-each>
  </xsl:template>

  <!-- One field per name in resto: the name itself (header) or the value in dati. -->
  <xsl:template name="riga">
    <xsl:param name="resto"/>
    <xsl:param name="dati"/>
    <xsl:variable name="nome" select="substring-before($resto, ' ')"/>
    <xsl:text>"</xsl:text>
    <xsl:choose>
      <xsl:when test="$dati"><xsl:value-of select="$dati/*[local-name() = $nome]"/></xsl:when>
      <xsl:otherwise><xsl:value-of select="$nome"/></xsl:otherwise>
    </xsl:choose>
    <xsl:text>"</xsl:text>
    <xsl:choose>
      <xsl:when test="substring-after($resto, ' ')">
        <xsl:value-of select="$List_Separator"/>
        <xsl:call-template name="riga">
          <xsl:with-param name="resto" select="substring-after($resto, ' ')"/>
          <xsl:with-param name="dati" select="$dati"/>
        </xsl:call-template>
      </xsl:when>
      <xsl:otherwise><xsl:text>&#13;&#10;</xsl:text></xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
