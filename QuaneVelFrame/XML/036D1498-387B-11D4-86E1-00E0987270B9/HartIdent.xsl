<?xml version="1.0"?>
<!-- HART ident transformation for the topology scan (FDT 1.2.1: first *.xsl in XMLSchemaPath\<protocol id>;
     FDT 1.2: registry TopologyScan\FDT1.2IdentTransformations). A gateway's scan answer becomes
     DTMScanIdentSchema ScanIdentifications, a catalogue entry's DtmInfo becomes DTMDeviceTypeIdentSchema
     DeviceIdentifications. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:h="x-schema:FDTHARTScanIdentSchema.xml"
  xmlns:i="x-schema:DTMInformationSchema.xml" xmlns:ident="x-schema:DTMIdentSchema.xml" exclude-result-prefixes="h i">
  <xsl:template match="/h:FDT">
    <FDT xmlns="x-schema:DTMScanIdentSchema.xml">
      <ScanIdentifications>
        <xsl:for-each select="h:ScanIdentifications/h:ScanIdentification">
          <ScanIdentification>
            <IdAddress ident:protocolSpecificName="shortAddress" ident:value="{@shortAddress}"/>
            <IdDeviceTag ident:protocolSpecificName="tag" ident:value="{@tag}"/>
            <IdManufacturer ident:protocolSpecificName="manufacturerId" ident:value="{@manufacturerId}"/>
            <IdTypeID ident:protocolSpecificName="deviceTypeId" ident:value="{@deviceTypeId}"/>
          </ScanIdentification>
        </xsl:for-each>
      </ScanIdentifications>
    </FDT>
  </xsl:template>
  <xsl:template match="/i:FDT">
    <FDT xmlns="x-schema:DTMDeviceTypeIdentSchema.xml">
      <DeviceIdentifications>
        <xsl:for-each select="i:DtmInfo/i:DtmDeviceTypes//i:DtmDeviceType">
          <DeviceIdentification ident:idDTMSupportLevel="specificSupport">
            <IdManufacturer ident:protocolSpecificName="manufacturerId" ident:value="{i:DeviceTypeInformation/@vendor}"/>
            <IdTypeID ident:protocolSpecificName="deviceTypeId" ident:value="{@name}"/>
          </DeviceIdentification>
        </xsl:for-each>
      </DeviceIdentifications>
    </FDT>
  </xsl:template>
</xsl:stylesheet>
