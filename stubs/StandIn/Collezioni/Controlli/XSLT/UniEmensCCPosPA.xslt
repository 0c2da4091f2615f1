<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: merges the agency's answer on the public-administration positions (the saved answer named by the parameter RispostaPosPA, rows PosPA by CFAzienda, PRGAZIENDA and AnnoMese) into ListaPosPA/PosPA of the declaration. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:strip-space elements="*"/>
  <xsl:param name="RispostaPosPA"/>
  <xsl:variable name="cc" select="document($RispostaPosPA)//PosPA"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="PosPA/CarContrPosPA"/>
  <xsl:template match="PosPA/PRGAZIENDA">
    <xsl:copy-of select="."/>
    <xsl:variable name="riga" select="$cc[PRGAZIENDA = current() and CFAzienda = current()/../../../CFAzienda and AnnoMese = current()/../../../AnnoMeseDenuncia][1]"/>
    <xsl:if test="$riga">
      <CarContrPosPA>
        <Denominazione><xsl:value-of select="$riga/Denominazione"/></Denominazione>
        <Comparto><xsl:value-of select="$riga/Comparto"/></Comparto>
      </CarContrPosPA>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
