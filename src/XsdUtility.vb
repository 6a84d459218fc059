' Validates an XmlDocument against an XSD supplied as bytes and gathers every schema-read and
' validation message through one shared handler.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Class XsdUtility


    Public Shared Function ValidujXmlVociXsd(doc As XmlDocument, obsahXsdSuboru() As Byte,
            vyvolatExceptionAkJeChyba As Boolean) As Boolean
        Try
            If IsNothing(doc) Then Throw New ArgumentException("doc")
            If IsNothing(obsahXsdSuboru) Then Throw New ArgumentException("obsahXsdSuboru")

            Dim chybovaSprava As New StringBuilder
            Dim nasloChybu = False

            ' The same handler serves schema parsing and document validation, so errors from both
            ' end up in one combined message.
            Dim obslZvalidaciu As Schema.ValidationEventHandler =
                    Sub(sender, e)
                        '// catch the error if validation fails
                        chybovaSprava.AppendLine(e.Message)
                        nasloChybu = True
                    End Sub

            Dim schema As XmlSchema
            Using memstream As New MemoryStream(obsahXsdSuboru)
                schema = XmlSchema.Read(memstream, obslZvalidaciu)
            End Using

            doc.Schemas.Add(schema)

            doc.Validate(obslZvalidaciu)

            ' All collected messages go into one exception. Depending on
            ' vyvolatExceptionAkJeChyba, the catch then rethrows it, along with argument errors,
            ' or returns False.
            If nasloChybu Then
                Throw New XmlSchemaValidationException(chybovaSprava.ToString())
            End If

            Return True
        Catch
            If vyvolatExceptionAkJeChyba Then Throw
            Return False
        End Try
    End Function

End Class
