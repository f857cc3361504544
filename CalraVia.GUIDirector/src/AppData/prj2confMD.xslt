<?xml version="1.0" encoding="utf-8"?>
<!-- Project document to the configuration of the master entry point of a MatricialDigital system:
     that device keeps the project as it is (its upload gives it back as the project). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="utf-8"/>
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>
</xsl:stylesheet>
