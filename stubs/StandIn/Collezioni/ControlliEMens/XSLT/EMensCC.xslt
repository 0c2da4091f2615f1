<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": merges the agency's answer (CarContr.xml, rows PosContributiva by Matricola and AnnoMese = YYYYMM[DD]) into the positions of the EMens declaration that lack their contribution characteristics. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:strip-space elements="*"/>
  <xsl:variable name="cc" select="document('../../CarContr/CarContr.xml')/*/PosContributiva"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="PosContributiva[not(CaratteristicheContributive/CSC)]/Matricola">
    <xsl:copy-of select="."/>
    <xsl:variable name="periodo" select="concat(substring(../../AnnoMeseDenuncia, 1, 4), substring(../../AnnoMeseDenuncia, 6, 2))"/>
    <xsl:variable name="riga" select="$cc[Matricola = current() and substring(AnnoMese, 1, 6) = $periodo][1]"/>
    <xsl:if test="string($riga/CSC)">
      <CaratteristicheContributive>
        <CSC><xsl:value-of select="$riga/CSC"/></CSC>
        <xsl:if test="string($riga/StringaCA)">
          <StringaCA><xsl:value-of select="$riga/StringaCA"/></StringaCA>
        </xsl:if>
        <xsl:if test="string($riga/ISTAT)">
          <ISTAT><xsl:value-of select="$riga/ISTAT"/></ISTAT>
        </xsl:if>
      </CaratteristicheContributive>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
