Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports Xunit

''' <summary>
''' Each test works in a fresh folder of its own under the temporary folder: logs in "lg" with
''' month folders, yyyyMMdd names and the extension "log", and a ZIP beside it.
''' </summary>
Public Class LogovanieDoSuboruTests
  Implements IDisposable

  ''' <summary>
  ''' Each test instance gets its own GUID-named root, and xUnit builds a new instance per test, so
  ''' tests never share log files. Dispose removes the whole tree.
  ''' </summary>
  Private ReadOnly _koren As String = Path.Combine(Path.GetTempPath(), "talroza-" & Guid.NewGuid().ToString("N"))
  Private ReadOnly _hlavny As String = Path.Combine(_koren, "lg")
  Private ReadOnly _zip As String = Path.Combine(_koren, "logy.zip")
  ''' <summary>
  ''' Built before any folder exists on disk, so the tests also show that writes create the year and
  ''' month folders themselves.
  ''' </summary>
  Private ReadOnly _log As New LogovanieDoSuboru(_hlavny, "log",
      LogovanieDoSuboru.E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMesiac,
      LogovanieDoSuboru.E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMdd)

  ''' <summary>
  ''' The recursive delete also removes the ZIP beside the log folder. The Exists check covers a
  ''' test that never wrote anything.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If Directory.Exists(_koren) Then Directory.Delete(_koren, True)
  End Sub

  ''' <summary>
  ''' Kind Utc matches the UTC day the logger puts in file names, so expected paths such as
  ''' 20260105.log follow directly from the arguments.
  ''' </summary>
  Private Shared Function Utc(rok As Integer, mesiac As Integer, den As Integer) As DateTime
    Return New DateTime(rok, mesiac, den, 0, 0, 0, DateTimeKind.Utc)
  End Function

  ''' <summary>
  ''' Joins the parts under the main folder with the platform separator, e.g. Subor("2026", "01",
  ''' "20260105.log") gives lg/2026/01/20260105.log.
  ''' </summary>
  Private Function Subor(ParamArray casti() As String) As String
    Return Path.Combine({_hlavny}.Concat(casti).ToArray())
  End Function

  ''' <summary>Logs of 3, 5, 7 and 9 bytes, across a year and two months.</summary>
  Private Sub ZapisStyriLogy()
    ' An upper bound n makes n+1 zero bytes. False replaces whatever the file held.
    _log.ZapisBinarneUdajeDoSuboru(Utc(2025, 11, 9), New Byte(2) {}, False)
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 1, 5), New Byte(4) {}, False)
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 3, 7), New Byte(6) {}, False)
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 3, 20), New Byte(8) {}, False)
  End Sub

  ''' <summary>
  ''' The entry names are sorted so the comparison ignores archive order. Disposing the archive also
  ''' closes the stream, so later runs can reopen the same ZIP.
  ''' </summary>
  Private Function ZaznamyZip() As String()
    Using zip As New ZipArchive(File.OpenRead(_zip), ZipArchiveMode.Read)
      Return zip.Entries.Select(Function(z) z.FullName).OrderBy(Function(n) n).ToArray()
    End Using
  End Function

  <Fact>
  Public Sub Konstruktor_OdmietaNespravneParametre()
    Dim mesiac = LogovanieDoSuboru.E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMesiac
    Dim den = LogovanieDoSuboru.E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMdd
    ' Three rejected cases: an empty folder, day-level folders with month-only names, and an
    ' extension containing "-".
    Assert.Throws(Of ArgumentException)(Function() New LogovanieDoSuboru("", "log", mesiac, den))
    Assert.Throws(Of ArgumentException)(Function() New LogovanieDoSuboru(_hlavny, "log",
        LogovanieDoSuboru.E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeDen, LogovanieDoSuboru.E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMM))
    Assert.Throws(Of ArgumentException)(Function() New LogovanieDoSuboru(_hlavny, "l-g", mesiac, den))
  End Sub

  <Fact>
  Public Sub NazovSuboru_PodlaUtcDatumuASpat()
    ' 23:30 UTC is already the next day in a zone east of UTC: the name keeps the UTC day.
    Dim nazov As String = _log.GenerujNazovSuboru(New DateTime(2026, 1, 5, 23, 30, 0, DateTimeKind.Utc).ToLocalTime(), False)
    ' A local time is passed in, yet the name is 20260105 because the logger converts to UTC
    ' first. Reading the name back gives midnight of that UTC day.
    Assert.Equal(Subor("2026", "01", "20260105.log"), nazov)
    Assert.Equal(Utc(2026, 1, 5), _log.ZistiDatumCasZoSuboru(nazov).ToUniversalTime())
    ' A name with dashes does not fit the yyyyMMdd pattern, so it throws rather than returning a
    ' date.
    Assert.Throws(Of LogovanieDoSuboru.NekorektnyFormatNazvuSuboruException)(
        Function() _log.ZistiDatumCasZoSuboru(Subor("2026", "01", "2026-01-05.log")))
  End Sub

  <Fact>
  Public Sub ZapisTextuAHex_SCasomVUtc()
    ' The stamp keeps only milliseconds, so the parsed time can fall just before the real write
    ' time. Moving the lower bound back 1 ms keeps InRange true.
    Dim pred As DateTime = DateTime.UtcNow.AddMilliseconds(-1)
    ' With True, each line of multi-line text gets its own stamp and tab and ends with
    ' Environment.NewLine. With False, as on the next two writes, text is appended bare.
    _log.ZapisStringNaKoniecSuboru("a" & vbCrLf & "b", True)
    Dim po As DateTime = DateTime.UtcNow
    _log.ZapisStringNaKoniecSuboru("x", False)
    ' The hex form is prompt, tab, then lowercase two-digit hex per byte, so {&HA, &HFF} becomes
    ' 0aff.
    _log.ZapisHexNaKoniecSuboru("prompt", {&HA, &HFF}, False)

    Dim obsah As String = File.ReadAllText(_log.NajdiNajnovsiSubor())
    ' The pattern yyyy-MM-ddTHH:mm:ss.fffZ is exactly 24 characters, so the first 24 hold the
    ' stamp.
    Dim pecat As String = obsah.Substring(0, 24)
    Assert.Equal(pecat & vbTab & "a" & Environment.NewLine & pecat & vbTab & "b" & Environment.NewLine &
                 "x" & "prompt" & vbTab & "0aff", obsah)
    ' AssumeUniversal with AdjustToUniversal gives a Utc-kind value that compares correctly with
    ' pred and po.
    Dim cas As DateTime = DateTime.ParseExact(pecat, "yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture,
                                              DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
    Assert.InRange(cas, pred, po)
  End Sub

  <Fact>
  Public Sub ZapisBinarnychUdajov_PripajaAleboNahradza()
    ' True appends, so {1,2} then {3} gives 1,2,3. The later False write leaves only 4.
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 1, 5), {1, 2}, False)
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 1, 5), {3}, True)
    Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Subor("2026", "01", "20260105.log")))
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 1, 5), {4}, False)
    Assert.Equal(New Byte() {4}, File.ReadAllBytes(Subor("2026", "01", "20260105.log")))
  End Sub

  <Fact>
  Public Sub ZapisElementu_VkladaPredKoncovyTag()
    ' The first element into a missing file gets wrapped in a new root.
    Dim prvy = _log.ZapisElementNaKoniecXmlSuboru(Utc(2026, 3, 7), "root", "<e>ž</e>")
    Assert.Equal("<root><e>ž</e></root>", File.ReadAllText(prvy.fname))

    Dim doc As New XmlDocument()
    Dim element As XmlElement = doc.CreateElement("f")
    element.InnerText = "dva"
    ' start_pos and length count UTF-8 bytes: "<root><e>ž</e>" is 15 bytes, since ž takes two, so
    ' the element starts at 15, not 14.
    Dim druhy = _log.ZapisElementNaKoniecXmlSuboru(Utc(2026, 3, 7), "root", element)
    Dim bajty() As Byte = File.ReadAllBytes(druhy.fname)
    Assert.Equal("<f>dva</f>", Encoding.UTF8.GetString(bajty, CInt(druhy.start_pos), CInt(druhy.length)))
    doc.Load(druhy.fname)
    Assert.Equal("<root><e>ž</e><f>dva</f></root>", doc.OuterXml)

    ' A log with no "<" gets the root after what it holds, which stays.
    _log.ZapisBinarneUdajeDoSuboru(Utc(2026, 3, 8), Encoding.UTF8.GetBytes("text"), False)
    ' "text" is 4 bytes and "<root>" 6 more, so the element starts at byte 10.
    Dim treti = _log.ZapisElementNaKoniecXmlSuboru(Utc(2026, 3, 8), "root", "<g/>")
    Assert.Equal("text<root><g/></root>", File.ReadAllText(treti.fname))
    Assert.Equal(10L, treti.start_pos)
  End Sub

  <Fact>
  Public Sub Hladanie_CezMesiaceARoky()
    ' With no logs at all, the searches return "" rather than throwing.
    Assert.Equal("", _log.NajdiNajnovsiSubor())
    Assert.Equal("", _log.NajdiNajblizsiSubor(Utc(2026, 1, 5)))
    ZapisStyriLogy()
    ' A folder left empty is deleted on the way.
    Directory.CreateDirectory(Subor("2025", "12"))

    ' From a date, the previous log lies strictly before it. The 03-07 log itself is skipped, and
    ' the search goes back into January.
    Assert.Equal(Subor("2026", "01", "20260105.log"), _log.NajdiPredchadzajuciSubor(Utc(2026, 3, 7)))
    ' Starting from a file, the search crosses the year boundary from 2026/01 to 2025/11 past the
    ' empty 2025/12.
    Assert.Equal(Subor("2025", "11", "20251109.log"), _log.NajdiPredchadzajuciSubor(Subor("2026", "01", "20260105.log")))
    Assert.Equal(Subor("2026", "03", "20260307.log"), _log.NajdiPredchadzajuciSubor(Subor("2026", "03", "20260320.log")))
    ' Nothing precedes the oldest log, so the result is empty.
    Assert.Equal("", _log.NajdiPredchadzajuciSubor(Utc(2025, 11, 9)))
    Assert.Equal(Subor("2026", "01", "20260105.log"), _log.NajdiNasledujuciSubor(Utc(2025, 11, 9)))
    Assert.False(Directory.Exists(Subor("2025", "12")))
    Assert.Equal(Subor("2026", "03", "20260307.log"), _log.NajdiNasledujuciSubor(Subor("2026", "01", "20260105.log")))
    Assert.Equal("", _log.NajdiNasledujuciSubor(Utc(2026, 3, 20)))
    Assert.Equal(Subor("2025", "11", "20251109.log"), _log.NajdiNajstarsiSubor())
    Assert.Equal(Subor("2026", "03", "20260320.log"), _log.NajdiNajnovsiSubor())
    Assert.Equal(Subor("2026", "01", "20260105.log"), _log.NajdiNajblizsiSubor(Utc(2026, 1, 5)))
    ' 2026-02-20 is 46 days after 01-05 but 15 days before 03-07, so March wins.
    Assert.Equal(Subor("2026", "03", "20260307.log"), _log.NajdiNajblizsiSubor(Utc(2026, 2, 20)))
    ' 2026-01-10 is 5 days from 01-05 and 56 days from 03-07.
    Assert.Equal(Subor("2026", "01", "20260105.log"), _log.NajdiNajblizsiSubor(Utc(2026, 1, 10)))
  End Sub

  <Fact>
  Public Sub VymazStareLogy_NechavaLogPresneKDatumu()
    ZapisStyriLogy()
    ' Only logs dated strictly before the limit go, so the 3-byte November log is removed and 21
    ' bytes remain.
    _log.VymazStareLogy(Utc(2026, 1, 5))
    Assert.False(File.Exists(Subor("2025", "11", "20251109.log")))
    Assert.True(File.Exists(Subor("2026", "01", "20260105.log")))
    Assert.Equal(5 + 7 + 9, _log.ZistiPribliznuVelkostVsetkychLogov())
  End Sub

  <Fact>
  Public Sub ZalohujLogy_RozsahSObomaKoncami()
    ZapisStyriLogy()
    Dim vRozsahu = {Subor("2026", "01", "20260105.log"), Subor("2026", "03", "20260307.log")}
    ' Entry names are paths relative to the main folder. Cutting _hlavny's length keeps the
    ' leading separator.
    Dim ocakavane = vRozsahu.Select(Function(s) s.Substring(_hlavny.Length)).ToArray()

    _log.ZalohujLogy(Utc(2026, 1, 5), Utc(2026, 3, 7), False, _zip, Function() False, Sub(p) Return)
    ' Both range ends are included. A second run into the same ZIP still leaves just two entries,
    ' so entries are not duplicated.
    _log.ZalohujLogy(Utc(2026, 1, 5), Utc(2026, 3, 7), False, _zip, Function() False, Sub(p) Return)
    Assert.Equal(ocakavane, ZaznamyZip())
    Assert.All(vRozsahu, Sub(s) Assert.True(File.Exists(s)))

    ' Cancelled after the first log is archived: every original stays.
    Dim volania As Integer = 0
    ' The cancel callback is polled repeatedly. The counter makes it answer False first and True
    ' from the second call on.
    Assert.Throws(Of OperationCanceledException)(
        Sub() _log.ZalohujLogy(Utc(2026, 1, 5), Utc(2026, 3, 7), True, _zip, Function()
                                                                                  volania += 1
                                                                                  Return volania > 1
                                                                                End Function, Sub(p) Return))
    Assert.All(vRozsahu, Sub(s) Assert.True(File.Exists(s)))

    Dim povodna As CultureInfo = modMain.AktualnaKulturaThread
    Dim prompty As New List(Of String)
    Try
      ' The Slovak culture makes the prompts come out translated. The Finally restores it because
      ' modMain holds it for every test.
      modMain.AktualnaKulturaThread = LokalizaciaBase.ZistiKulturuPreDanyIso3Jazyk("slk")
      _log.ZalohujLogy(Utc(2026, 1, 5), Utc(2026, 3, 7), True, _zip, Function() False, Sub(p) prompty.Add(p))
    Finally
      modMain.AktualnaKulturaThread = povodna
    End Try
    Assert.Equal(ocakavane, ZaznamyZip())
    Assert.All(vRozsahu, Sub(s) Assert.False(File.Exists(s)))
    Assert.True(File.Exists(Subor("2025", "11", "20251109.log")))
    Assert.True(File.Exists(Subor("2026", "03", "20260320.log")))
    ' Five prompts for two logs. Only prompts 0, 1 and 3 are checked, and the delete prompt
    ' carries the full path.
    Assert.Equal(5, prompty.Count)
    Assert.Equal("Vytváram ZIP súbor", prompty(0))
    Assert.StartsWith("Pridávam súbor ", prompty(1))
    Assert.Equal("Mažem súbor " & vRozsahu(0), prompty(3))
  End Sub

End Class
