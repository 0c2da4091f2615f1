<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": the extended controls of the EMens declaration. Writes the controls log (Elaborazione: Inizio, one Errore per position still lacking its contribution characteristics, gravita 3, Fine). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="oggi"/>
  <xsl:param name="vers"/>
  <xsl:param name="versctrl"/>
  <xsl:template match="/">
    <Elaborazione VersSFTW="{$vers}" VersCtrl="{$versctrl}">
      <Inizio><xsl:value-of select="$oggi"/></Inizio>
      <xsl:for-each select="/DenunceRetributiveMensili/Azienda/PosContributiva[not(CaratteristicheContributive/CSC)]">
        <Errore iderr="E001" gravita="3" contesto="PosContributiva" AnnoMeseDenuncia="{../AnnoMeseDenuncia}" CFAzienda="{../CFAzienda}" Matricola="{Matricola}">
          <Msg><xsl:value-of select="concat('Caratteristiche contributive assenti per la matricola ', Matricola, ' nel periodo ', ../AnnoMeseDenuncia)"/></Msg>
          <chiave valore="Cod. Errore">E001</chiave>
          <chiave valore="AnnoMeseDenuncia"><xsl:value-of select="../AnnoMeseDenuncia"/></chiave>
          <chiave valore="Matricola"><xsl:value-of select="Matricola"/></chiave>
        </Errore>
      </xsl:for-each>
      <Fine><xsl:value-of select="$oggi"/></Fine>
    </Elaborazione>
  </xsl:template>
</xsl:stylesheet>
