<?xml version="1.0" encoding="utf-8"?>
<!-- Shows a ThermCal state file as nested lists of its settings and data. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/">
    <html>
      <head><title>ThermCal state</title></head>
      <body>
        <h1>ThermCal state: <xsl:value-of select="CalibrationData/CalibrationName" /></h1>
        <xsl:apply-templates select="CalibrationData" />
      </body>
    </html>
  </xsl:template>
  <xsl:template match="*">
    <ul>
      <xsl:for-each select="*">
        <li>
          <b><xsl:value-of select="name()" /></b>
          <xsl:choose>
            <xsl:when test="*"><xsl:apply-templates select="." /></xsl:when>
            <xsl:otherwise>: <xsl:value-of select="." /></xsl:otherwise>
          </xsl:choose>
        </li>
      </xsl:for-each>
    </ul>
  </xsl:template>
</xsl:stylesheet>
