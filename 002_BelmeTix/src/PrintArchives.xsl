<?xml version="1.0" encoding="utf-8"?>
<!-- The page of a printed table (PrintTable writes PrintArchive.xml beside the program): its
     customer, scale and version, and its filled records under the field names. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/Archive">
    <html><body>
      <h2><xsl:value-of select="ArchiveName"/></h2>
      <p><xsl:value-of select="CustName"/>, <xsl:value-of select="ScaleName"/> (<xsl:value-of select="ScaleVersion"/>)</p>
      <table border="1">
        <tr><xsl:for-each select="Columns/*"><th><xsl:value-of select="."/></th></xsl:for-each></tr>
        <xsl:for-each select="Records/Record">
          <tr><xsl:for-each select="*"><td><xsl:value-of select="."/></td></xsl:for-each></tr>
        </xsl:for-each>
      </table>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
