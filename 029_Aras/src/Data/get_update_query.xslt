<?xml version="1.0" encoding="utf-8"?>
<!-- The update query of the notifications proxy: asks the server whether an update message is due
     (the GetUpdateInfo action answers with a Message item). Parameters: the SOAP envelope start and end. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes"/>
  <xsl:param name="EnvelopeBodyStart"/>
  <xsl:param name="EnvelopeBodyEnd"/>
  <xsl:template match="/">
    <xsl:value-of select="$EnvelopeBodyStart" disable-output-escaping="yes"/>
    <ApplyAML>
      <AML>
        <Item type="Message" action="GetUpdateInfo"/>
      </AML>
    </ApplyAML>
    <xsl:value-of select="$EnvelopeBodyEnd" disable-output-escaping="yes"/>
  </xsl:template>
</xsl:stylesheet>
