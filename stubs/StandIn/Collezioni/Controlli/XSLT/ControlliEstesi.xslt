<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: the extended controls. Writes the controls log (Elaborazione: Inizio, one Errore per finding, Fine); gravita 3 blocks, 2 can be forced (by its "Cod. Errore"), 1 warns. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="oggi"/>
  <xsl:param name="vers"/>
  <xsl:param name="versctrl"/>
  <xsl:template match="/">
    <Elaborazione VersSFTW="{$vers}" VersCtrl="{$versctrl}">
      <Inizio><xsl:value-of select="$oggi"/></Inizio>
      <xsl:apply-templates select="//PosContributiva | //DenunciaIndividuale"/>
      <Fine><xsl:value-of select="$oggi"/></Fine>
    </Elaborazione>
  </xsl:template>

  <xsl:template match="PosContributiva">
    <xsl:if test="not(CaratteristicheContributive/CSC)">
      <xsl:call-template name="errore">
        <xsl:with-param name="codice">E001</xsl:with-param>
        <xsl:with-param name="gravita">3</xsl:with-param>
        <xsl:with-param name="msg" select="concat('Caratteristiche contributive assenti per la matricola ', Matricola, ' nel periodo ', ../AnnoMeseDenuncia)"/>
      </xsl:call-template>
    </xsl:if>
  </xsl:template>

  <xsl:template match="DenunciaIndividuale">
    <xsl:if test="number(DatiRetributivi/Contributo) &gt; number(DatiRetributivi/Imponibile)">
      <xsl:call-template name="errore">
        <xsl:with-param name="codice">E002</xsl:with-param>
        <xsl:with-param name="gravita">2</xsl:with-param>
        <xsl:with-param name="msg" select="concat('Il contributo (', DatiRetributivi/Contributo, ') supera la retribuzione imponibile (', DatiRetributivi/Imponibile, ')')"/>
        <xsl:with-param name="dato">Contributo</xsl:with-param>
      </xsl:call-template>
    </xsl:if>
    <xsl:if test="number(DatiRetributivi/Imponibile) = 0">
      <xsl:call-template name="errore">
        <xsl:with-param name="codice">E003</xsl:with-param>
        <xsl:with-param name="gravita">1</xsl:with-param>
        <xsl:with-param name="msg">Imponibile pari a zero</xsl:with-param>
        <xsl:with-param name="dato">Imponibile</xsl:with-param>
      </xsl:call-template>
    </xsl:if>
  </xsl:template>

  <!-- Context: the PosContributiva or the DenunciaIndividuale the finding is about. -->
  <xsl:template name="errore">
    <xsl:param name="codice"/>
    <xsl:param name="gravita"/>
    <xsl:param name="msg"/>
    <xsl:param name="dato"/>
    <xsl:variable name="pos" select="ancestor-or-self::PosContributiva"/>
    <Errore iderr="{$codice}" gravita="{$gravita}" contesto="{local-name()}" AnnoMeseDenuncia="{$pos/../AnnoMeseDenuncia}" CFAzienda="{$pos/../CFAzienda}" Matricola="{$pos/Matricola}">
      <xsl:if test="self::DenunciaIndividuale">
        <xsl:attribute name="CFLavoratore"><xsl:value-of select="CFLavoratore"/></xsl:attribute>
      </xsl:if>
      <Msg><xsl:value-of select="$msg"/></Msg>
      <chiave valore="Cod. Errore"><xsl:value-of select="$codice"/></chiave>
      <chiave valore="AnnoMeseDenuncia"><xsl:value-of select="$pos/../AnnoMeseDenuncia"/></chiave>
      <chiave valore="Matricola"><xsl:value-of select="$pos/Matricola"/></chiave>
      <xsl:if test="self::DenunciaIndividuale">
        <chiave valore="CFLavoratore"><xsl:value-of select="CFLavoratore"/></chiave>
        <chiave valore="Qualifica"><xsl:value-of select="concat(Qualifica1, ',', Qualifica2, ',', Qualifica3)"/></chiave>
        <chiave valore="TipoContribuzione"><xsl:value-of select="TipoContribuzione"/></chiave>
      </xsl:if>
      <xsl:if test="$dato">
        <arg DatoErrato="{$dato}"><xsl:value-of select="DatiRetributivi/*[local-name() = $dato]"/></arg>
      </xsl:if>
    </Errore>
  </xsl:template>
</xsl:stylesheet>
