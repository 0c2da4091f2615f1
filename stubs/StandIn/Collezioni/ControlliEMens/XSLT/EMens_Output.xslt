<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": the EMens declaration to transmit, the checked declaration stamped with the processing time and the versions. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="oggi"/>
  <xsl:param name="vers"/>
  <xsl:param name="versprot"/>
  <xsl:param name="verssftw"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="/DenunceRetributiveMensili">
    <DenunceRetributiveMensili DataElaborazione="{$oggi}" VersCtrl="{$vers}" VersProt="{$versprot}" VersSFTW="{$verssftw}">
      <xsl:apply-templates select="node()"/>
    </DenunceRetributiveMensili>
  </xsl:template>
</xsl:stylesheet>
