<?xml version="1.0" encoding="utf-8"?>
<!-- The page of a printed print format (PrintVector.Print writes PrintFormat.xml beside the program):
     its customer, scale, name, notes, rows and the preview of its printout. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/Vectors">
    <html><body>
      <xsl:for-each select="Vector">
        <h2><xsl:value-of select="Number"/> - <xsl:value-of select="Name"/></h2>
        <p><xsl:value-of select="Customer"/>, <xsl:value-of select="Scale"/></p>
        <xsl:for-each select="Notes/Note"><p><xsl:value-of select="Value"/></p></xsl:for-each>
        <table border="1">
          <tr><th>Index</th><th>Value</th><th>Preview</th><th>Description</th></tr>
          <xsl:for-each select="Rows/Row">
            <tr><td><xsl:value-of select="Index"/></td><td><xsl:value-of select="Value"/></td>
              <td><xsl:value-of select="Preview"/></td><td><xsl:value-of select="Description"/></td></tr>
          </xsl:for-each>
        </table>
        <pre><xsl:for-each select="Preview/Row"><xsl:value-of select="Value"/><xsl:text>&#10;</xsl:text></xsl:for-each></pre>
      </xsl:for-each>
    </body></html>
  </xsl:template>
</xsl:stylesheet>
