<?xml version="1.0" encoding="utf-8"?>
<!-- DirectoryFilesViewer's files (directory/file) as icons; the caller takes the markup inside the root. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes"/>
  <xsl:param name="baseUrl"/>
  <xsl:template match="/directory">
    <div>
      <xsl:for-each select="file">
        <img src="{$baseUrl}/{@name}" title="{@name}" alt="{@name}"/>
      </xsl:for-each>
    </div>
  </xsl:template>
</xsl:stylesheet>
