<?xml version="1.0" encoding="utf-8"?>
<!-- View of an invoice file of the old system (Invoice/Content) for "Kiểm tra hóa đơn": its fields as a table. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" />
  <xsl:template match="/">
    <html>
      <head><meta charset="utf-8" /><style>body{font-family:Arial,sans-serif} td{border:1px solid #999;padding:2px 6px}</style></head>
      <body>
        <xsl:for-each select="//Invoice/Content">
          <h2>HÓA ĐƠN <xsl:value-of select="InvoicePattern" /> - <xsl:value-of select="SerialNo" /> - <xsl:value-of select="InvoiceNo" /></h2>
          <table>
            <xsl:for-each select="*[not(*)]">
              <tr><td><xsl:value-of select="name()" /></td><td><xsl:value-of select="." /></td></tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
