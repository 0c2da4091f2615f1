<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: merges the agency's answer on the agricultural positions (CarContrDMAG.xml, rows PosDMAGCC by CIDA and AnnoMeseDenuncia, Esito OK) into the PosAgri of the declaration that lack their CarContrPosAgri. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:strip-space elements="*"/>
  <xsl:variable name="cc" select="document('../../CarContrDMAG/CarContrDMAG.xml')/*/PosDMAGCC[Esito = 'OK']"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="PosAgri/CarContrPosAgri[. = '']"/>
  <xsl:template match="PosAgri[not(CarContrPosAgri) or CarContrPosAgri = '']/CIDA">
    <xsl:copy-of select="."/>
    <xsl:variable name="riga" select="$cc[CIDA = current() and AnnoMeseDenuncia = current()/../../AnnoMeseDenuncia][1]"/>
    <xsl:if test="$riga">
      <CarContrPosAgri>
        <CodiceISTATAzienda><xsl:value-of select="$riga/CodiceISTATAzienda"/></CodiceISTATAzienda>
        <CodiceProgressivoAzienda><xsl:value-of select="$riga/CodiceProgressivoAzienda"/></CodiceProgressivoAzienda>
        <TipoDitta1><xsl:value-of select="$riga/TipoDitta1"/></TipoDitta1>
        <TipoDitta2><xsl:value-of select="$riga/TipoDitta2"/></TipoDitta2>
        <CodiceFiscale><xsl:value-of select="$riga/CodiceFiscale"/></CodiceFiscale>
      </CarContrPosAgri>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
