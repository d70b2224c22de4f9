<?xml version="1.0" encoding="utf-8"?>
<!-- The print style of an FDT 1.2 DTM's documentation (IDtmDocumentation): a table of the device's parameters.
     The device object fills in $(...) texts and the xsl:param values (registry ...\Settings\Print) before it transforms. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:d="x-schema:DTMDocumentationSchema.xml" exclude-result-prefixes="d">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:param name="parParsView">table</xsl:param>
  <xsl:param name="parGridLines">1</xsl:param>
  <xsl:param name="parDeviceDescr">1</xsl:param>
  <xsl:param name="parGraphics">1</xsl:param>
  <xsl:param name="parParGroupTitle">1</xsl:param>
  <xsl:param name="parAttrNames">1</xsl:param>
  <xsl:param name="parUnit">1</xsl:param>
  <xsl:param name="parStatus">1</xsl:param>
  <xsl:param name="parRanges">1</xsl:param>
  <xsl:param name="parDescription">1</xsl:param>
  <xsl:param name="parUnitList">1</xsl:param>
  <xsl:template match="/">
    <html><body>
      <h1>$(DTMNAME)</h1>
      <xsl:for-each select="//d:DtmDocumentation">
        <xsl:if test="$parDeviceDescr = '1'">
          <p>$(DeviceType): <xsl:value-of select="@deviceType"/>, $(Manufacturer): <xsl:value-of select="@vendor"/>, $(DeviceTag): <xsl:value-of select="@tag"/></p>
        </xsl:if>
        <h2>$(DeviceParameters)</h2>
        <table border="{$parGridLines}">
          <tr><th>$(Name)</th><th>$(Value)</th></tr>
          <xsl:for-each select="d:Parameter"><tr><td><xsl:value-of select="@name"/></td><td><xsl:value-of select="@value"/></td></tr></xsl:for-each>
        </table>
      </xsl:for-each>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
