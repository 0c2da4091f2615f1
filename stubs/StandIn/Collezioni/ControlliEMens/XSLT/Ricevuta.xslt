<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": second stage of the EMens receipt; stamps the versions and the time the contribution data were taken, and adds the DenunceRetributiveMensili element that will carry the transmitted file. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="vers"/>
  <xsl:param name="versprot"/>
  <xsl:param name="verssftw"/>
  <xsl:param name="DataPrelievoCarContr"/>
  <xsl:template match="/Ricevuta">
    <Ricevuta VersCtrl="{$vers}" VersProt="{$versprot}" VersSFTW="{$verssftw}" DataPrelievoCarContr="{$DataPrelievoCarContr}">
      <xsl:copy-of select="*"/>
      <DenunceRetributiveMensili/>
    </Ricevuta>
  </xsl:template>
</xsl:stylesheet>
