<?xml version="1.0" encoding="utf-8"?>
<!-- Device configuration to project document: the content of the device's conf becomes the
     project's again, under configurator (the reverse of prj2conf.xslt). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="utf-8"/>
  <xsl:template match="/conf">
    <configurator>
      <xsl:apply-templates select="@*|node()"/>
    </configurator>
  </xsl:template>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
</xsl:stylesheet>
