<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: merges the agency's answer on the sport and entertainment positions (CarContrEnpals.xml, rows PosSportSpet by CodiceGruppo, NumeroAttivita and Periodo) into the positions of the declaration that lack their Denominazione. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:strip-space elements="*"/>
  <xsl:variable name="cc" select="document('../../CarContrEnpals/CarContrEnpals.xml')/*/PosSportSpet"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="PosSportSpet/Denominazione[. = '']"/>
  <xsl:template match="PosSportSpet[not(Denominazione) or Denominazione = '']/NumeroAttivita">
    <xsl:copy-of select="."/>
    <xsl:variable name="riga" select="$cc[CodiceGruppo = current()/../CodiceGruppo and NumeroAttivita = current() and Periodo = current()/../../AnnoMeseDenuncia][1]"/>
    <xsl:if test="string($riga/Denominazione)">
      <Denominazione><xsl:value-of select="$riga/Denominazione"/></Denominazione>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
