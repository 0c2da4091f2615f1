<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in control collection "ControlliEMens": normal form of the EMens declaration to transmit (no formatting whitespace, no empty elements). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:strip-space elements="*"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
  <xsl:template match="*[not(node()) and not(@*)]"/>
</xsl:stylesheet>
