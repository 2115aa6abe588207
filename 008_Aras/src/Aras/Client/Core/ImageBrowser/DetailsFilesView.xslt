<?xml version="1.0" encoding="utf-8"?>
<!-- DirectoryFilesViewer's files (directory/file) as a grid: one row per image, its URL as the row id. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes"/>
  <xsl:param name="baseUrl"/>
  <xsl:template match="/directory">
    <table>
      <thead><th>Name</th><th>Type</th><th>Size</th></thead>
      <xsl:for-each select="file">
        <tr id="{$baseUrl}/{@name}"><td><xsl:value-of select="@name"/></td><td><xsl:value-of select="@extension"/></td><td><xsl:value-of select="@filelength"/></td></tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
