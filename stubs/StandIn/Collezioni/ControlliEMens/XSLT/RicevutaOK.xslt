<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": first stage of the EMens receipt, the summary of the checked declaration (sender, and per company and position the count and totals of the individual declarations). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/DenunceRetributiveMensili">
    <Ricevuta>
      <DatiMittente>
        <CFPersonaMittente><xsl:value-of select="DatiMittente/CFPersonaMittente"/></CFPersonaMittente>
      </DatiMittente>
      <xsl:for-each select="Azienda">
        <Azienda AnnoMeseDenuncia="{AnnoMeseDenuncia}" CFAzienda="{CFAzienda}">
          <xsl:for-each select="PosContributiva">
            <PosContributiva Matricola="{Matricola}" CSC="{CaratteristicheContributive/CSC}" DenunceIndividuali="{count(DenunciaIndividuale)}"
                             Imponibile="{format-number(sum(DenunciaIndividuale/DatiRetributivi/Imponibile), '0.00')}"
                             Contributo="{format-number(sum(DenunciaIndividuale/DatiRetributivi/Contributo), '0.00')}"/>
          </xsl:for-each>
        </Azienda>
      </xsl:for-each>
    </Ricevuta>
  </xsl:template>
</xsl:stylesheet>
