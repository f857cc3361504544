<?xml version="1.0" encoding="utf-8"?>
<!-- Project document to device configuration: the device takes the project's content under its
     own root element, conf (conf2prj.xslt turns it back into a project). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="utf-8"/>
  <xsl:template match="/configurator">
    <conf>
      <xsl:apply-templates select="@*|node()"/>
    </conf>
  </xsl:template>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
</xsl:stylesheet>
