<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection: the request to the agency for the agricultural positions, one PosizioniDMAG row (CIDA, AnnoMese, CodiceFiscaleAziendaDich) per PosAgri of the declaration that lacks its CarContrPosAgri. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/">
    <NewDataSet>
      <xsl:for-each select="*//PosAgri[not(CarContrPosAgri) or CarContrPosAgri = '']">
        <PosizioniDMAG>
          <CIDA><xsl:value-of select="CIDA"/></CIDA>
          <AnnoMese><xsl:value-of select="../AnnoMeseDenuncia"/></AnnoMese>
          <CodiceFiscaleAziendaDich><xsl:value-of select="../CFAzienda"/></CodiceFiscaleAziendaDich>
        </PosizioniDMAG>
      </xsl:for-each>
    </NewDataSet>
  </xsl:template>
</xsl:stylesheet>
