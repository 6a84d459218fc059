Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports Xunit

Public Class XsdUtilityTests

  Private Shared Function Dokument(xml As String) As XmlDocument
    Dim doc As New XmlDocument()
    doc.LoadXml(xml)
    Return doc
  End Function

  <Fact>
  Public Sub ValidujXmlVociXsd_PrijmeLenStrukturuSchemy()
    ' The schema comes as resource bytes. The last argument chooses between throwing on an invalid
    ' document and returning False.
    Dim xsd() As Byte = My.Resources.localisationXsd
    Assert.True(XsdUtility.ValidujXmlVociXsd(Dokument(Encoding.UTF8.GetString(My.Resources.localisationXml)), xsd, True))

    ' Here t holds a deu element the schema does not allow, and the exception message names it.
    Const zly As String = "<localisation><t><eng>a</eng><deu>b</deu></t></localisation>"
    Assert.False(XsdUtility.ValidujXmlVociXsd(Dokument(zly), xsd, False))
    Dim chyba = Assert.Throws(Of XmlSchemaValidationException)(
        Function() XsdUtility.ValidujXmlVociXsd(Dokument(zly), xsd, True))
    Assert.Contains("deu", chyba.Message)
  End Sub

End Class
