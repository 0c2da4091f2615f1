<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": the Distinta, an HTML outline of the checked EMens declaration (company, position, individual declarations) with folding images ../openf.gif and ../closef.gif; captions from Etichette.xml in PercorsoFileXML. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-16"/>
  <xsl:param name="NomeFile"/>
  <xsl:param name="PercorsoFileXML"/>
  <xsl:variable name="etichette" select="document(concat($PercorsoFileXML, '/Etichette.xml'))/Etichette/Etichetta"/>

  <xsl:template match="/DenunceRetributiveMensili">
    <html>
      <head>
        <title><xsl:value-of select="concat($etichette[@nome = 'Distinta'], ' ', $NomeFile)"/></title>
        <script type="text/javascript">function apri(img) { var d = img.parentNode.lastChild; var aperto = d.style.display != 'none'; d.style.display = aperto ? 'none' : 'block'; img.src = aperto ? '../closef.gif' : '../openf.gif'; }</script>
      </head>
      <body>
        <h2><xsl:value-of select="concat($etichette[@nome = 'Distinta'], ' ', $NomeFile)"/></h2>
        <p><xsl:value-of select="concat($etichette[@nome = 'CFPersonaMittente'], ': ', DatiMittente/CFPersonaMittente)"/></p>
        <xsl:for-each select="Azienda">
          <div>
            <img src="../openf.gif" onclick="apri(this)"/>
            <xsl:value-of select="concat(' ', $etichette[@nome = 'Azienda'], ' ', CFAzienda, ', ', $etichette[@nome = 'AnnoMeseDenuncia'], ' ', AnnoMeseDenuncia)"/>
            <div style="margin-left: 2em">
              <xsl:for-each select="PosContributiva">
                <div>
                  <img src="../openf.gif" onclick="apri(this)"/>
                  <xsl:value-of select="concat(' ', $etichette[@nome = 'PosContributiva'], ' ', Matricola, ' (CSC ', CaratteristicheContributive/CSC, ')')"/>
                  <div style="margin-left: 2em">
                    <table border="1">
                      <tr>
                        <th><xsl:value-of select="$etichette[@nome = 'CFLavoratore']"/></th>
                        <th><xsl:value-of select="$etichette[@nome = 'Qualifica']"/></th>
                        <th><xsl:value-of select="$etichette[@nome = 'TipoContribuzione']"/></th>
                        <th><xsl:value-of select="$etichette[@nome = 'Imponibile']"/></th>
                        <th><xsl:value-of select="$etichette[@nome = 'Contributo']"/></th>
                      </tr>
                      <xsl:for-each select="DenunciaIndividuale">
                        <tr>
                          <td><xsl:value-of select="CFLavoratore"/></td>
                          <td><xsl:value-of select="concat(Qualifica1, Qualifica2, Qualifica3)"/></td>
                          <td><xsl:value-of select="TipoContribuzione"/></td>
                          <td><xsl:value-of select="DatiRetributivi/Imponibile"/></td>
                          <td><xsl:value-of select="DatiRetributivi/Contributo"/></td>
                        </tr>
                      </xsl:for-each>
                    </table>
                  </div>
                </div>
              </xsl:for-each>
            </div>
          </div>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
