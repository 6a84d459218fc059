' Translates UI strings using an embedded XML resource. In it, each record's default-language text
' is the lookup key and its sibling elements, named by three-letter language codes, hold the
' translations. The resource is parsed and schema-checked lazily on first use. Preloz then picks
' the text for the current thread culture, turns {newline} markers into line breaks and fills
' format placeholders, falling back to the original text when no translation is found.
Imports System.Threading
Imports System.Globalization
Imports System.Xml
Imports System.Xml.Schema

Module LokalizaciaBase
    Dim _nazovLokalizacnehoSuboru As String
    ''' <summary>
    ''' Maps each key text to a per-language dictionary of translations; Nothing means the resource
    ''' has not been loaded yet.
    ''' </summary>
    Dim _preklady As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
    ''' <summary>
    ''' Language codes seen in the resource; after loading it no longer holds the default language.
    ''' </summary>
    Dim ReadOnly PodporovaneJazykyPrekladovVLokalizacnomSuboreIso3 As New HashSet(Of String)

#Region "Interne metody pre pripravu pre nasledne vybratie prekladov"

    Private Sub NacitajEmbededSuborSPrekladmi()
        ' Assigned before parsing starts, so NacitajPrekladyAkTreba does not call this again even
        ' if parsing below stops on an error.
        _preklady = New Dictionary(Of String, Dictionary(Of String, String))
        PodporovaneJazykyPrekladovVLokalizacnomSuboreIso3.Clear()
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(System.Text.Encoding.UTF8.GetString(My.Resources.localisationXml))
        ' Passing True makes a schema violation throw here, which leaves the dictionary empty.
        XsdUtility.ValidujXmlVociXsd(xmlDoc, My.Resources.localisationXsd, True)

        Dim xmlRoot As XmlElement = xmlDoc.FirstChild
        Dim xmlZaznam As XmlElement
        For Each xmlZaznam In xmlRoot.ChildNodes
            If IsNothing(xmlZaznam) Then Continue For
            If Not xmlZaznam.Name = "t" Then Continue For

            Dim preklady As New Dictionary(Of String, String)
            Dim xElement As XmlElement
            For Each xElement In xmlZaznam.ChildNodes
                Dim nazovJazykaIso3 As String = xElement.Name
                ' If a record repeats a language element, Add throws.
                preklady.Add(nazovJazykaIso3, xElement.InnerText)
                If Not PodporovaneJazykyPrekladovVLokalizacnomSuboreIso3.Contains(nazovJazykaIso3) Then
                    PodporovaneJazykyPrekladovVLokalizacnomSuboreIso3.Add(nazovJazykaIso3)
                End If
            Next

            ' The default-language text becomes the key, and a record without that element throws
            ' here. Records with a blank key are skipped, and a repeated key makes Add throw.
            Dim kluc As String = preklady(LokalizaciaDefaultJazykIso3)
            If Not String.IsNullOrWhiteSpace(kluc) Then
                preklady.Remove(LokalizaciaDefaultJazykIso3)
                _preklady.Add(kluc, preklady)
            End If
        Next
        ' ZistiZoznamPodporovanychJazykovVLokalizacnomSuboreIso3 adds the default language back to
        ' the list it returns.
        PodporovaneJazykyPrekladovVLokalizacnomSuboreIso3.Remove(LokalizaciaDefaultJazykIso3)
    End Sub


    Private Sub NacitajPrekladyAkTreba()
        ' Errors while loading are suppressed, so callers get untranslated text instead of
        ' exceptions.
        On Error Resume Next
        If IsNothing(_preklady) Then
            NacitajEmbededSuborSPrekladmi()
        End If
    End Sub
#End Region

#Region "Formatovanie nacitaneho prekladu textu - nahradzovanie informacii a pod."

    Private Function NahradNewLine(preklad As String) As String
        On Error Resume Next
        If String.IsNullOrEmpty(preklad) = False Then
            '- pokus sa tu nahradit {newline}
            Dim newLhodnota = "{newline}"
            Dim newLindex As Integer = preklad.IndexOf(newLhodnota, StringComparison.Ordinal)
            If newLindex >= 0 Then
                ' Replaces every occurrence, e.g. "a{newline}b{newline}c" becomes three lines. The
                ' loop ends because the inserted CRLF never contains the marker.
                Do Until newLindex < 0
                    preklad = preklad.Substring(0, newLindex) + vbCrLf + preklad.Substring(newLindex + (newLhodnota.Length))
                    newLindex = preklad.IndexOf(newLhodnota, StringComparison.Ordinal)
                Loop
            End If
        End If
        Return preklad
    End Function

    Private Function NahradHodnotyVPreklade(preklad As String, ParamArray hodnotyNaNahradenie() As String) As String
        On Error Resume Next

        ' If formatting fails, e.g. "{2}" with only two values, the error is skipped and nahradeny
        ' stays Nothing, so the unformatted text is returned.
        Dim nahradeny As String =
            String.Format(Thread.CurrentThread.CurrentCulture, preklad, hodnotyNaNahradenie)

        If String.IsNullOrEmpty(nahradeny) Then
            nahradeny = preklad
        End If
        Return nahradeny
    End Function

    Private Function PripravPrekladBezNahradenychUdajov(original As String) As String
        If String.IsNullOrEmpty(original) Then
            Return ""
        End If

        NacitajPrekladyAkTreba()
        Dim pHodnota As Dictionary(Of String, String) = Nothing
        _preklady.TryGetValue(original, pHodnota)
        ' Under an English culture this gives "eng", which was removed from each record, so the
        ' key text itself is returned.
        Dim iso3AktualnaKultura As String = Thread.CurrentThread.CurrentCulture.ThreeLetterISOLanguageName

        Dim preklad As String = ""
        If Not IsNothing(pHodnota) Then
            pHodnota.TryGetValue(iso3AktualnaKultura, preklad)
        End If

        If String.IsNullOrEmpty(preklad) Then preklad = original

        preklad = NahradNewLine(preklad)
        Return preklad
    End Function

    ''' <summary>
    ''' An empty original gives String.Empty. Otherwise the result is the current culture's
    ''' translation, or the original, with placeholders filled from hodnotyNaNahradenie.
    ''' </summary>
    Public Function Preloz(original As String, ParamArray hodnotyNaNahradenie() As String) As String
        On Error Resume Next
        Dim preklad As String = PripravPrekladBezNahradenychUdajov(original)
        If String.IsNullOrEmpty(preklad) Then Return String.Empty

        Return NahradHodnotyVPreklade(preklad, hodnotyNaNahradenie)
    End Function


#End Region

#Region "Metody pre vybratie jazyka ak sa dosiahlo zlepenie textu"
    Public Function ZistiZoznamPodporovanychJazykovVLokalizacnomSuboreIso3() As List(Of String)
        NacitajPrekladyAkTreba()
        Dim zoznam As List(Of String) = PodporovaneJazykyPrekladovVLokalizacnomSuboreIso3.ToList()
        If Not zoznam.Contains(LokalizaciaDefaultJazykIso3) Then
            zoznam.Add(LokalizaciaDefaultJazykIso3)
        End If

        Return zoznam
    End Function

    Public Function ZistiKulturuPreDanyIso3Jazyk(iso3KodJazyka As String) As CultureInfo
        NacitajPrekladyAkTreba()
        Dim kulturyJazykov = ZistiZoznamPodporovanychJazykovVLokalizacnomSuboreIso3()
        ' Matches only neutral cultures whose code appears in the resource's list. A code absent
        ' from the resource falls back to the current culture.
        Dim kulturaThreadu As CultureInfo = (From ii As CultureInfo In
                                                CultureInfo.GetCultures(CultureTypes.NeutralCultures)
                                             Where kulturyJazykov.Contains(ii.ThreeLetterISOLanguageName)
                                             Where ii.ThreeLetterISOLanguageName = iso3KodJazyka).FirstOrDefault()

        If IsNothing(kulturaThreadu) Then kulturaThreadu = CultureInfo.CurrentCulture

        Return kulturaThreadu
    End Function

    ''' <summary>
    ''' The default language, whose element text serves as each record's translation key.
    ''' </summary>
    Public Function LokalizaciaDefaultJazykIso3() As String
        Return "eng"
    End Function

#End Region

End Module
