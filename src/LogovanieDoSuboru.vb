Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.IO.Compression
Imports System.Xml

Friend Class LogovanieDoSuboru


#Region "Declares"

  ''' <summary>
  ''' Where an element was written: the file, and its UTF-8 byte offset and length.
  ''' </summary>
  Public Structure XML_POS
    Dim fname As String
    Dim start_pos As Long
    Dim length As Long
  End Structure

  ''' <summary>
  ''' Udáva hierarchiu podadresárov tak, že
  ''' najnižší adresár je:
  ''' NajnizsiAdresarJeHlavnyAdresar = 0
  ''' NajnizsiAdresarJeRok = 1
  ''' NajnizsiAdresarJeMesiac = 2
  ''' NajnizsiAdresarJeDen = 3
  ''' NajnizsiAdresarJeHodina = 4
  ''' NajnizsiAdresarJeMinuta = 5
  ''' NajnizsiAdresarJeSekunda = 6
  ''' Hodnota enumu je rovná počtu podadresárov.
  ''' </summary>
  Public Enum E_HIERARCHIA_ADRESAROV As Integer
    NajnizsiAdresarJeHlavnyAdresar = 0
    NajnizsiAdresarJeRok = 1
    NajnizsiAdresarJeMesiac = 2
    NajnizsiAdresarJeDen = 3
    NajnizsiAdresarJeHodina = 4
    NajnizsiAdresarJeMinuta = 5
    NajnizsiAdresarJeSekunda = 6
  End Enum

  ''' <summary>
  ''' Udáva presnosť času v názve súboru.
  ''' Hodnota enumu určuje formát dátumu a času v názve súboru.
  ''' </summary>
  Public Enum E_PRESNOST_CASU_V_NAZVE_SUBORU As Integer
    ''' <summary>
    ''' Each value is the number of date parts in the name minus one.
    ''' </summary>
    yyyy = 0  'rok
    yyyyMM = 1  'rok a mesiac
    yyyyMMdd = 2  'rok, mesiac, den
    yyyyMMddHH = 3  'rok, mesiac, den, hodina
    yyyyMMddHHmm = 4  'rok, mesiac, den, hodina a minuta
    yyyyMMddHHmmss = 5  'rok, mesiac, den, hodina, minuta, sekunda
    yyyyMMddHHmmssfff = 6  'rok, mesiac, den, hodina, minuta, sekunda, milisekunda
  End Enum

#End Region

#Region "Declares"

  Private _main_dir_name As String
  Private _pripona_suboru_bez_bodky As String
  Private _format_datumu_casu_v_nazve_suboru As String
  Private _hierarchia_adresarov As E_HIERARCHIA_ADRESAROV
  Private _praca_so_suborovym_systemom_SyncLock As Object = New Object

#End Region

#Region "Konstruktor"

  Public Sub New(
      mainDirNameParam As String,
      priponaSuboruBezBodkyParam As String,
      hierarchiaAdresarovParam As E_HIERARCHIA_ADRESAROV,
      presnostCasuVNazveSuboruParam As E_PRESNOST_CASU_V_NAZVE_SUBORU
  )
    If String.IsNullOrEmpty(mainDirNameParam) Then Throw New ArgumentException("mainDirNameParam")

    'vypočítaj cestu
    mainDirNameParam = Path.GetFullPath(mainDirNameParam)

    'zmeň na malé písmena
    mainDirNameParam = mainDirNameParam.ToLower()

    'over, že to nie je executable adresár aplikácie
    If String.Compare(mainDirNameParam, Path.GetFullPath(My.Application.Info.DirectoryPath), True) = 0 Then
      Throw New ArgumentException("mainDirNameParam")
    End If

    'nastav výsledky výpočtu
    Me.MainDirName = mainDirNameParam

    'nastav prípony
    Me.PriponaSuboruBezBodky = priponaSuboruBezBodkyParam

    'nastav úroveň vnorenia
    Me.HierarchiaAdresarov = hierarchiaAdresarovParam

    'nastav formát dátumu
    Select Case presnostCasuVNazveSuboruParam
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyy  'rok
        ' Each precision value n gives n+1 date parts in the file name, and each hierarchy value h
        ' gives h directory levels. Requiring h <= n makes every name carry all of its
        ' directories' parts plus at least one more. ZistiDatumCasZoSuboru reads the date from the
        ' name alone.
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeHlavnyAdresar Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyy"
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMM  'rok a mesiac
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeRok Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyyMM"
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMdd  'rok, mesiac, den
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMesiac Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyyMMdd"
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMddHH  'rok, mesiac, den, hodina
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeDen Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyyMMddHH"
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMddHHmm  'rok, mesiac, den, hodina a minuta
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeHodina Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyyMMddHHmm"
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMddHHmmss  'rok, mesiac, den, hodina, minuta, sekunda
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMinuta Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyyMMddHHmmss"
      Case E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMddHHmmssfff  'rok, mesiac, den, hodina, minuta, sekunda, milisekunda
        If hierarchiaAdresarovParam > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeSekunda Then
          Throw New ArgumentException("presnostCasuVNazveSuboruParam")
        End If
        Me.FormatDatumuCasuVNazveSuboru = "yyyyMMddHHmmssfff"
      Case Else
        Throw New ArgumentException("presnostCasuVNazveSuboruParam")
    End Select
  End Sub

#End Region

#Region "Properties"

  Public Property MainDirName As String
    Get
      Return _main_dir_name
    End Get
    Private Set(value As String)
      _main_dir_name = value
    End Set
  End Property

  Public Property PriponaSuboruBezBodky As String
    Get
      Return _pripona_suboru_bez_bodky
    End Get
    Private Set(value As String)
      If String.IsNullOrEmpty(value) Then Throw New ArgumentException("PriponaSuboruBezBodky")
      value = value.ToLower()

      'over obsah suboru: "_", "a".."z", "0".."9"
      For Each c As Char In value
        ' The extension also goes into the "*." search pattern and the file name. Only 0-9, a-z
        ' and "_" are accepted, so no wildcard or path character can get in.
        If c < "0"c OrElse c > "9"c Then
          If c < "a"c OrElse c > "z"c Then
            If c <> "_"c Then
              Throw New ArgumentException("PriponaSuboruBezBodky")
            End If
          End If
        End If
      Next
      _pripona_suboru_bez_bodky = value
    End Set
  End Property

  Public Property FormatDatumuCasuVNazveSuboru As String
    Get
      Return _format_datumu_casu_v_nazve_suboru
    End Get
    Private Set(value As String)
      _format_datumu_casu_v_nazve_suboru = value
    End Set
  End Property

  Public Property HierarchiaAdresarov As E_HIERARCHIA_ADRESAROV
    Get
      Return _hierarchia_adresarov
    End Get
    Private Set(value As E_HIERARCHIA_ADRESAROV)
      _hierarchia_adresarov = value
    End Set
  End Property

#End Region

#Region "Pravé metódy"

  <Serializable()>
  Public Class NekorektnyFormatNazvuSuboruException
    Inherits Exception
    Sub New(fname As String)
      MyBase.New("Incorrect file name format" & vbCrLf & fname)
    End Sub
  End Class

  Public Function GenerujNazovNajnizsiehoAdresara(dd As DateTime, flagVytvoritAdresar As Boolean) As String

    Return Me.GenerujNazovAdresara(dd, Me.HierarchiaAdresarov, flagVytvoritAdresar)

  End Function

  Private Function GenerujNazovAdresara(dd As DateTime, urovenHierarchie As E_HIERARCHIA_ADRESAROV, flagVytvoritAdresar As Boolean) As String

    'over platnosť dátumu
    If dd = DateTime.MinValue Or dd = DateTime.MaxValue Then Throw New ArgumentException("dd")

    'zjednoť na UniversalTime
    dd = dd.ToUniversalTime()

    'generuj názov podadresárov
    Dim sb As New StringBuilder(Me.MainDirName)

    'priprav adresár rok
    If urovenHierarchie >= E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeRok Then
      sb.Append(Path.DirectorySeparatorChar)
      sb.Append(dd.ToString("yyyy", CultureInfo.InvariantCulture))
    End If

    'priprav adresár mesiac
    If urovenHierarchie >= E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMesiac Then
      sb.Append(Path.DirectorySeparatorChar)
      sb.Append(dd.ToString("MM", CultureInfo.InvariantCulture))
    End If

    'priprav adresár deň 
    If urovenHierarchie >= E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeDen Then
      sb.Append(Path.DirectorySeparatorChar)
      sb.Append(dd.ToString("dd", CultureInfo.InvariantCulture))
    End If

    'priprav adresár hodina
    If urovenHierarchie >= E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeHodina Then
      sb.Append(Path.DirectorySeparatorChar)
      sb.Append(dd.ToString("HH", CultureInfo.InvariantCulture))
    End If

    'priprav adresár minúta
    If urovenHierarchie >= E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMinuta Then
      sb.Append(Path.DirectorySeparatorChar)
      sb.Append(dd.ToString("mm", CultureInfo.InvariantCulture))
    End If

    'priprav adresár sekunda 
    If urovenHierarchie >= E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeSekunda Then
      sb.Append(Path.DirectorySeparatorChar)
      sb.Append(dd.ToString("ss", CultureInfo.InvariantCulture))
    End If

    'vyrob výstup
    Dim result As String = sb.ToString()

    'vytvor, ak už nie je
    If flagVytvoritAdresar Then
      SyncLock Me._praca_so_suborovym_systemom_SyncLock
        If Not My.Computer.FileSystem.DirectoryExists(result) Then
          My.Computer.FileSystem.CreateDirectory(result)
        End If
      End SyncLock
    End If

    'vráť výsledok
    Return result

  End Function

  ''' <summary>
  ''' Full path: lowest directory, then the UTC time in FormatDatumuCasuVNazveSuboru, then the
  ''' extension. Under yyyyMMdd at Mesiac level this is main\yyyy\MM\yyyyMMdd.ext.
  ''' </summary>
  Public Function GenerujNazovSuboru(dd As DateTime, flagVytvoritAdresar As Boolean) As String
    'nastav čas na UniversalTime
    dd = dd.ToUniversalTime()

    'zisti názov adresára
    Dim fullDirName As String = Me.GenerujNazovAdresara(dd, Me.HierarchiaAdresarov, flagVytvoritAdresar)

    'vytvor názov súboru
    Dim result As New StringBuilder()
    result.Append(fullDirName)
    result.Append(Path.DirectorySeparatorChar)
    result.Append(dd.ToString(Me.FormatDatumuCasuVNazveSuboru, CultureInfo.InvariantCulture))
    result.Append(".")
    result.Append(Me.PriponaSuboruBezBodky)

    'vráť výsledok
    Return result.ToString()

  End Function

  Public Sub ZapisStringNaKoniecSuboru(prompt As String, flagVlozitAktualnyDatumCas As Boolean)

    'zamkni súborový systém
    SyncLock Me._praca_so_suborovym_systemom_SyncLock

      'zisti názov súboru
      Dim dd As DateTime = DateTime.Now
      ' The file is named inside the lock from the same moment as the timestamp. The same lock is
      ' taken again inside the call, which works because SyncLock allows re-entry by one thread.
      Dim fname As String = Me.GenerujNazovSuboru(dd, flagVytvoritAdresar:=True)

      'priprav vstupný prompt
      Dim sb As New StringBuilder()
      ' With the timestamp, a Nothing prompt writes no bytes. Without it, the prompt is written as
      ' given, with no line end added.
      If flagVlozitAktualnyDatumCas Then
        Dim dtProms As String = dd.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
        ' CRLF is replaced before a lone CR, so CRLF becomes one LF and not two. "a" CRLF "b"
        ' gives two lines, each "timestamp<TAB>text" ending in CRLF.
        If Not IsNothing(prompt) Then prompt = prompt.Replace(vbCrLf, vbLf)
        If Not IsNothing(prompt) Then prompt = prompt.Replace(vbCr, vbLf)
        If Not IsNothing(prompt) Then
          Dim lines() As String = prompt.Split(New String() {vbLf}, StringSplitOptions.None)
          For Each line In lines
            line = dtProms & vbTab & line
            sb.AppendLine(line)  'AppendLine pridá vbCrLf lebo Windows to tak potrebuje
          Next
        End If
      Else
        sb.Append(prompt)
      End If

      'do binárneho formátu konvertuj
      Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(sb.ToString())

      'priprav samotný súbor
      My.Computer.FileSystem.WriteAllBytes(fname, buffer, True)

    End SyncLock

  End Sub

  Public Sub ZapisHexNaKoniecSuboru(prompt As String, bytes() As Byte, flagVlozitAktualnyDatumCas As Boolean)

    'priprav prompt textový
    Dim sb As New StringBuilder()
    For Each bbb As Byte In bytes
      ' Two lower-case hex digits per byte: bytes 0A and FF give "0aff".
      sb.AppendFormat("{0:x2}", bbb)
    Next

    'pripoj
    If Not String.IsNullOrEmpty(prompt) Then prompt = prompt & vbTab
    Me.ZapisStringNaKoniecSuboru(prompt & sb.ToString(), flagVlozitAktualnyDatumCas)

  End Sub

  ''' <summary>
  ''' Writes data to the log for datumCas. It appends when append is set and replaces the file
  ''' otherwise.
  ''' </summary>
  Public Sub ZapisBinarneUdajeDoSuboru(datumCas As DateTime, data() As Byte, append As Boolean)
    SyncLock Me._praca_so_suborovym_systemom_SyncLock
      Dim fname As String = Me.GenerujNazovSuboru(datumCas, True)
      My.Computer.FileSystem.WriteAllBytes(fname, data, append)
    End SyncLock
  End Sub

  Public Function ZapisElementNaKoniecXmlSuboru(datumCas As DateTime, rootNameAkNeexistuje As String, xmlElement As XmlElement) As XML_POS
    Return Me.ZapisElementNaKoniecXmlSuboru(datumCas, rootNameAkNeexistuje, xmlElement.OuterXml)
  End Function

  ''' <summary>
  ''' Appends one element inside the root of the log file for datumCas and returns where its bytes
  ''' sit. A new file gets "&lt;root&gt;element&lt;/root&gt;", and so does the end of a file with no
  ''' "&lt;" in its last 50 bytes, whose bytes stay before it. Otherwise the element is written over
  ''' the last "&lt;" in the file, which is taken to start the closing root tag, and the bytes from
  ''' that "&lt;" onward are written again after it. start_pos and length are UTF-8 byte offsets, so
  ''' a reader can seek straight to the element.
  ''' </summary>
  Public Function ZapisElementNaKoniecXmlSuboru(datumCas As DateTime, rootNameAkNeexistuje As String, outerXml As String) As XML_POS

    Dim result As XML_POS = Nothing

    'over, či súbor existuje
    SyncLock Me._praca_so_suborovym_systemom_SyncLock
      Dim fname As String = Me.GenerujNazovSuboru(datumCas, True)
      result.fname = fname
      If My.Computer.FileSystem.FileExists(fname) Then GoTo go_label_koniec_suboru

go_label_novy_subor:
      'vytvor súbor, ak neexistuje, inak zapisuj za jeho obsah
      Using f As New FileStream(fname, FileMode.Append, FileAccess.Write)
        Dim rootTag() As Byte = System.Text.Encoding.UTF8.GetBytes($"<{rootNameAkNeexistuje}>")
        f.Write(rootTag, 0, rootTag.Length)
        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(outerXml)
        result.start_pos = f.Position
        f.Write(data, 0, data.Length)
        result.length = f.Position - result.start_pos
        rootTag = System.Text.Encoding.UTF8.GetBytes($"</{rootNameAkNeexistuje}>")
        f.Write(rootTag, 0, rootTag.Length)
      End Using
      Return result

go_label_koniec_suboru:
      'zajdi na koniec
      Using f As New FileStream(fname, FileMode.Open, FileAccess.ReadWrite)
        'načítaj posledných 50 bajtov súboru
        Dim buffer() As Byte = New Byte(49) {}
        ' Only the last 50 bytes are searched, so the closing root tag must fit in them. A file
        ' shorter than 50 bytes is read whole: a 30-byte file gives seek_pos 0 and a 30-byte
        ' buffer, and an empty file gives an empty buffer.
        Dim seek_pos As Long = f.Length - buffer.Count
        If seek_pos < 0 Then
          seek_pos = 0L
          ReDim buffer(CInt(f.Length) - 1)
        End If
        f.Seek(seek_pos, SeekOrigin.Begin)
        f.Read(buffer, 0, buffer.Length)

        'kym nenarazíš na začiatok XML elementu "<" počnúc od konca, tak hľadaj
        For r As Integer = buffer.Count - 1 To 0 Step -1
          If buffer(r) = Asc("<"c) Then  'našiel si začiatok XML elementu
            'nastav pracovnú pozíciu
            seek_pos = seek_pos + r
            'zajdi na pracovnú pozíciu
            f.Seek(seek_pos, SeekOrigin.Begin)
            'zapíš nový element do súboru
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(outerXml)
            result.start_pos = f.Position
            f.Write(data, 0, data.Count)
            result.length = f.Position - result.start_pos
            'doplň zvyšok udajov
            f.Write(buffer, r, buffer.Count - r)
            Return result  'KONIEC
          End If
        Next

        'začiatok elementu sa nenašiel, zapíš root s elementom na koniec súboru
        GoTo go_label_novy_subor

      End Using
    End SyncLock

  End Function

  Public Function ZistiDatumCasZoSuboru(fname As String) As DateTime

    'ulož názov súboru
    Dim original_fname As String = fname

    'over, či je to validný názov súboru
    If Not String.IsNullOrEmpty(fname) Then
      Dim i As Integer = fname.LastIndexOf(Path.DirectorySeparatorChar)
      If i >= 0 Then fname = fname.Substring(i + 1)
      If fname.EndsWith("." & Me.PriponaSuboruBezBodky, StringComparison.OrdinalIgnoreCase) Then
        fname = fname.Substring(0, fname.Length - ("." & Me.PriponaSuboruBezBodky).Length)
        Dim result As DateTime
        ' Only the file name is parsed, as UTC, with the directories dropped. The result is
        ' returned as local time. Any mismatch, Nothing included, throws
        ' NekorektnyFormatNazvuSuboruException.
        If DateTime.TryParseExact(fname, Me.FormatDatumuCasuVNazveSuboru, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, result) Then
          Return result.ToLocalTime()
        End If
      End If
    End If

    'hod chybu
    Throw New NekorektnyFormatNazvuSuboruException(original_fname)

  End Function

  ''' <summary>
  ''' Returns the newest log strictly older than dd, or "" if there is none. It climbs from the
  ''' lowest directory of dd toward MainDirName. At the first level with an earlier sibling it
  ''' descends through the largest earlier subdirectories. A dead end is deleted and the climb
  ''' restarts.
  ''' </summary>
  Public Function NajdiPredchadzajuciSubor(dd As DateTime) As String

    'over platnosť dátumu
    If dd = DateTime.MinValue Or dd = DateTime.MaxValue Then Throw New ArgumentException("dd")

go_label_0:
    'generuj názov súboru hľadaj v najnižšom adresári
    Dim fname As String = Me.GenerujNazovSuboru(dd, False)
    fname = fname.ToLower()
    Dim fullDirName As String = Me.GenerujNazovAdresara(dd, Me.HierarchiaAdresarov, False).ToLower()
go_label_1:

    'prečítaj zoznam súborov v najnižšom adresári
    'ak je tam niektorý súbor menší, vráť ho, inak choď do vyšších levelov stromu
    If My.Computer.FileSystem.DirectoryExists(fullDirName) Then

      'vyber všetky súbory, ktoré sú menšie než "fname"
      Dim dirList As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(fullDirName, FileIO.SearchOption.SearchTopLevelOnly, "*." & Me.PriponaSuboruBezBodky)
      ' Directory and file names are fixed-width and zero-padded, so string order matches time
      ' order. Both sides are lower-cased full paths with the same directory prefix, so this
      ' compares the timestamps. Returned paths are therefore lower case.
      Dim filteredDirList As IEnumerable(Of String) = dirList.Select(Function(ii As String) ii.ToLower()).Where(Function(lc) lc < fname)
      Dim fnamePred As String = filteredDirList.Max()
      If Not IsNothing(fnamePred) Then  'našiel si predchádzajúci súbor
        Return fnamePred
      End If

      'v adresári nie sú súbory vôbec. Vymaž aktuálny adresár a hľadaj ďalej
      If My.Computer.FileSystem.GetFiles(fullDirName, FileIO.SearchOption.SearchTopLevelOnly, "*." & Me.PriponaSuboruBezBodky).Count = 0 Then
        Try
          My.Computer.FileSystem.DeleteDirectory(fullDirName, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch excepX As Exception
          Throw New ApplicationException(excepX.Message & vbCrLf & fullDirName)
        End Try
        GoTo go_label_0
      End If

    End If

    'nie je vo vnútri súbor, hľadaj vo vyšších stromoch
go_label_2:

    Dim aktualnaHierarchia As E_HIERARCHIA_ADRESAROV = Me.HierarchiaAdresarov

    'prechádzaj na vyšší adresár
    Do While aktualnaHierarchia > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeHlavnyAdresar
      aktualnaHierarchia = CType(aktualnaHierarchia - 1, E_HIERARCHIA_ADRESAROV)
      Dim fullDirNameVyssi As String = Me.GenerujNazovAdresara(dd, aktualnaHierarchia, False)

      'ak vo vyššom adresári existujú podadresáre
      If My.Computer.FileSystem.DirectoryExists(fullDirNameVyssi) Then

        'najdi najväčší dir menší než vstupný
        Dim dirList As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(fullDirNameVyssi)
        ' Listing the parent returns the current directory's ancestor as well. With "main\y\03\05"
        ' as current, "main\y\03" sorts lower as a string, and the StartsWith test keeps it from
        ' being taken as an earlier sibling.
        Dim filteredDirList As IEnumerable(Of String) = dirList.Select(Function(ii As String) ii.ToLower()).Where(Function(lc) lc < fullDirName And Not fullDirName.StartsWith(lc))
        Dim subdirPred As String = filteredDirList.Max()
        If Not String.IsNullOrEmpty(subdirPred) Then  'našiel si najväčší nižší podadresár
          aktualnaHierarchia = CType(aktualnaHierarchia + 1, E_HIERARCHIA_ADRESAROV)

          'zostupuj, kým nedosiahneš najnižší level a vyhľadávaj
          Do While aktualnaHierarchia < Me.HierarchiaAdresarov
            Dim subdirPredDel As String = subdirPred

            'zisti najväčší adresár
            dirList = My.Computer.FileSystem.GetDirectories(subdirPred)
            filteredDirList = dirList.Select(Function(ii As String) ii.ToLower()).Where(Function(lc) lc < fullDirName And Not fullDirName.StartsWith(lc))
            subdirPred = filteredDirList.Max()

            'ak najväčší adresár nie je prítomný, tak adresár vymaž a rekurzívne to komplet opakuj
            If String.IsNullOrEmpty(subdirPred) Then
              Try
                My.Computer.FileSystem.DeleteDirectory(subdirPredDel, FileIO.DeleteDirectoryOption.DeleteAllContents)
              Catch excepX As Exception
                Throw New ApplicationException(excepX.Message & vbCrLf & subdirPredDel)
              End Try
              GoTo go_label_2
            End If

            aktualnaHierarchia = CType(aktualnaHierarchia + 1, E_HIERARCHIA_ADRESAROV)
          Loop

          'našiel si najnižšieho adresára
          fullDirName = subdirPred.ToLower()
          GoTo go_label_1
        End If

      End If

    Loop

    'našiel si úplne najstarší adresár a súbor ktorý je menší neexistuje
    Return ""

  End Function

  ''' <summary>
  ''' Mirror of NajdiPredchadzajuciSubor: returns the oldest log strictly newer than dd, or "". It
  ''' deletes empty directories in the same way.
  ''' </summary>
  Public Function NajdiNasledujuciSubor(dd As DateTime) As String

    'over platnosť dátumu
    If dd = DateTime.MinValue Or dd = DateTime.MaxValue Then Throw New ArgumentException("dd")

go_label_0:
    'generuj názov súboru hľadaj v najnižšom adresári
    Dim fname As String = Me.GenerujNazovSuboru(dd, False)
    fname = fname.ToLower()
    Dim fullDirName As String = Me.GenerujNazovAdresara(dd, Me.HierarchiaAdresarov, False).ToLower()
go_label_1:

    'prečítaj zoznam súborov v najnižšom adresári
    'ak je tam niektorý súbor väčší, vráť ho, inak choď do vyšších levelov stromu
    If My.Computer.FileSystem.DirectoryExists(fullDirName) Then

      'vyber všetky súbory, ktoré sú vyšší než "fname"
      Dim dirList As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(fullDirName, FileIO.SearchOption.SearchTopLevelOnly, "*." & Me.PriponaSuboruBezBodky)
      Dim filteredDirList As IEnumerable(Of String) = dirList.Select(Function(ii As String) ii.ToLower()).Where(Function(lc) lc > fname)
      Dim fnameNaslednik As String = filteredDirList.Min()
      If Not IsNothing(fnameNaslednik) Then  'našiel si nasledujúci súbor
        Return fnameNaslednik
      End If

      'v adresári nie sú súbory vôbec. Vymaž aktuálny adresár a hľadaj ďalej
      If My.Computer.FileSystem.GetFiles(fullDirName, FileIO.SearchOption.SearchTopLevelOnly, "*." & Me.PriponaSuboruBezBodky).Count = 0 Then
        Try
          My.Computer.FileSystem.DeleteDirectory(fullDirName, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch excepX As Exception
          Throw New ApplicationException(excepX.Message & vbCrLf & fullDirName)
        End Try
        GoTo go_label_0
      End If

    End If

    'nie je vo vnútri súbor, hľadaj vo vyšších stromoch
go_label_2:

    Dim aktualnaHierarchia As E_HIERARCHIA_ADRESAROV = Me.HierarchiaAdresarov

    Do While aktualnaHierarchia > E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeHlavnyAdresar
      aktualnaHierarchia = CType(aktualnaHierarchia - 1, E_HIERARCHIA_ADRESAROV)
      Dim fullDirNameVyssi As String = Me.GenerujNazovAdresara(dd, aktualnaHierarchia, False)

      'ak vo vyššom adresári existujú podadresáre
      If My.Computer.FileSystem.DirectoryExists(fullDirNameVyssi) Then

        'najdi najmenší dir väčší než vstupný
        Dim dirList As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(fullDirNameVyssi)
        ' Here no extra test is needed: an ancestor such as "main\y\03" is always less than
        ' "main\y\03\05", so the > filter drops it.
        Dim filteredDirList As IEnumerable(Of String) = dirList.Select(Function(ii As String) ii.ToLower()).Where(Function(lc) lc > fullDirName)
        Dim subdirNaslednik As String = filteredDirList.Min()
        If Not String.IsNullOrEmpty(subdirNaslednik) Then  'našiel si najmenší podadresár
          aktualnaHierarchia = CType(aktualnaHierarchia + 1, E_HIERARCHIA_ADRESAROV)

          'zostupuj, kým nedosiahneš najnižší level a vyhľadávaj
          Do While aktualnaHierarchia < Me.HierarchiaAdresarov
            Dim subdirNaslednikDel As String = subdirNaslednik

            'zisti najmenší adresár
            dirList = My.Computer.FileSystem.GetDirectories(subdirNaslednik)
            filteredDirList = dirList.Select(Function(ii As String) ii.ToLower()).Where(Function(lc) lc > fullDirName)
            subdirNaslednik = filteredDirList.Min()

            'ak najmenší adresár nie je prítomný, tak adresár vymaž a rekurzívne to komplet opakuj
            If String.IsNullOrEmpty(subdirNaslednik) Then
              Try
                My.Computer.FileSystem.DeleteDirectory(subdirNaslednikDel, FileIO.DeleteDirectoryOption.DeleteAllContents)
              Catch excepX As Exception
                Throw New ApplicationException(excepX.Message & vbCrLf & subdirNaslednikDel)
              End Try
              GoTo go_label_2
            End If

            aktualnaHierarchia = CType(aktualnaHierarchia + 1, E_HIERARCHIA_ADRESAROV)
          Loop

          'našiel si najnižšieho adresára
          fullDirName = subdirNaslednik.ToLower()
          GoTo go_label_1
        End If

      End If

    Loop

    'našiel si úplne najnovší adresár a súbor ktorý je väčší neexistuje
    Return ""

  End Function

  Public Function NajdiPredchadzajuciSubor(fname As String) As String

    Dim datumCas As DateTime = Me.ZistiDatumCasZoSuboru(fname)
    Return Me.NajdiPredchadzajuciSubor(datumCas)

  End Function

  Public Function NajdiNasledujuciSubor(fname As String) As String

    Dim datumCas As DateTime = Me.ZistiDatumCasZoSuboru(fname)
    Return Me.NajdiNasledujuciSubor(datumCas)

  End Function

  ''' <summary>
  ''' MinValue is rejected by the search, so it starts one year later and returns the first log
  ''' after that, or "".
  ''' </summary>
  Public Function NajdiNajstarsiSubor() As String

    Return Me.NajdiNasledujuciSubor(DateTime.MinValue.AddYears(1))

  End Function

  ''' <summary>
  ''' Mirror of NajdiNajstarsiSubor, starting one year before MaxValue.
  ''' </summary>
  Public Function NajdiNajnovsiSubor() As String

    Return Me.NajdiPredchadzajuciSubor(DateTime.MaxValue.AddYears(-1))

  End Function

  ''' <summary>
  ''' Returns the log for dd if it exists, otherwise the nearer of the previous and next logs, or ""
  ''' if neither exists.
  ''' </summary>
  Public Function NajdiNajblizsiSubor(dd As DateTime) As String

    'zjednoť na UniversalTime
    dd = dd.ToUniversalTime()
    Dim fname As String = Me.GenerujNazovSuboru(dd, False)

    'ak súbor existuje, vráť ho
    If My.Computer.FileSystem.FileExists(fname) Then
      Return fname

      'ak súbor neexistuje
    Else

      'nájdi najbližší súbor
      Dim prev As String = Me.NajdiPredchadzajuciSubor(dd)
      Dim nasl As String = Me.NajdiNasledujuciSubor(dd)

      'ak žiadnej neexistuje vráť prázdny reťazec
      If String.IsNullOrEmpty(prev) And String.IsNullOrEmpty(nasl) Then
        Return ""

      ElseIf String.IsNullOrEmpty(prev) Then
        Return nasl

      ElseIf String.IsNullOrEmpty(nasl) Then
        Return prev

      Else

        'nájdi bližší súbor
        Dim prevDate As DateTime = Me.ZistiDatumCasZoSuboru(prev).ToUniversalTime()
        Dim naslDate As DateTime = Me.ZistiDatumCasZoSuboru(nasl).ToUniversalTime()
        ' Distances are counted in whole days. When both are equal, including two files on the
        ' same day, the next file wins.
        Dim prevDiff As Long = Math.Abs(DateDiff(DateInterval.Day, dd, prevDate))
        Dim naslDiff As Long = Math.Abs(DateDiff(DateInterval.Day, dd, naslDate))

        If prevDiff < naslDiff Then
          Return prev
        Else
          Return nasl
        End If

      End If

    End If

  End Function

  ''' <summary>
  ''' Deletes every log older than maxDatumCas. A log at exactly maxDatumCas is kept. The oldest log
  ''' is searched again after each delete, and that search also removes emptied directories.
  ''' </summary>
  Public Sub VymazStareLogy(maxDatumCas As DateTime)

    maxDatumCas = maxDatumCas.ToUniversalTime()
    Dim nextSubor As String = Me.NajdiNajstarsiSubor()
    Do While Not String.IsNullOrEmpty(nextSubor)

      'ak datum súboru je väčší alebo je to samotný súbor, tak končíš
      Dim datum As DateTime = Me.ZistiDatumCasZoSuboru(nextSubor)
      datum = datum.ToUniversalTime()
      If datum >= maxDatumCas Then
        Exit Do
      End If

      'vymaž
      My.Computer.FileSystem.DeleteFile(nextSubor)
      nextSubor = Me.NajdiNajstarsiSubor()

    Loop

  End Sub

  Private Function ZistiVelkostLogovVAdresari(adresar As String) As Long

    ' Unreadable entries are skipped, so the total is approximate. It counts every file, whatever
    ' its extension.
    On Error Resume Next
    Dim result As Long = 0

    'najprv prepočítaj všetky podadresáre
    For Each podadresar As String In My.Computer.FileSystem.GetDirectories(adresar, FileIO.SearchOption.SearchTopLevelOnly)
      result = result + Me.ZistiVelkostLogovVAdresari(podadresar)
    Next

    'potom prepočítaj všetky súbory
    For Each subor As String In My.Computer.FileSystem.GetFiles(adresar)
      Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(subor)
      result = result + fi.Length
    Next

    Return result

  End Function

  Public Function ZistiPribliznuVelkostVsetkychLogov() As Long

    Return Me.ZistiVelkostLogovVAdresari(Me.MainDirName)

  End Function

  ''' <summary>
  ''' Archives logs whose time is between minDatumCas and maxDatumCas, both ends included. It adds
  ''' to an existing ZIP when there is one.
  ''' </summary>
  Public Sub ZalohujLogy(minDatumCas As DateTime, maxDatumCas As DateTime, flagVymazatOriginalnyLogSubor As Boolean, cielovySuborZipFName As String,
                         prerusOperaciuCallback As Func(Of Boolean), promptNastavFunc As Action(Of String))

    promptNastavFunc.Invoke(LokalizaciaBase.Preloz("Creating ZIP file"))

    Dim promptPridavamSubor As String = LokalizaciaBase.Preloz("Adding file")
    Dim promptMazemSubor As String = LokalizaciaBase.Preloz("Deleting file")
    Dim listDoMazania As New List(Of String)

    minDatumCas = minDatumCas.ToUniversalTime()
    maxDatumCas = maxDatumCas.ToUniversalTime()

    Using zipFile As New FileStream(cielovySuborZipFName, FileMode.OpenOrCreate)
      Using zipStream As New ZipArchive(zipFile, ZipArchiveMode.Update)

        ' MinValue is passed to NajdiNajstarsiSubor because the searches reject it and subtracting
        ' from it would overflow. Otherwise the start moves back one millisecond, so a file named
        ' exactly at minDatumCas counts as strictly following it.
        Dim nextSubor As String = If(minDatumCas = DateTime.MinValue, Me.NajdiNajstarsiSubor(), Me.NajdiNasledujuciSubor(minDatumCas.AddMilliseconds(-1)))
        Do While Not String.IsNullOrEmpty(nextSubor)
          If prerusOperaciuCallback.Invoke() Then Throw New OperationCanceledException()

          'ak sú súbory mimo rozsahu, tak končíš
          Dim datumCasVSubore As DateTime = Me.ZistiDatumCasZoSuboru(nextSubor)
          datumCasVSubore = datumCasVSubore.ToUniversalTime()
          If datumCasVSubore > maxDatumCas Then Exit Do

          If datumCasVSubore >= minDatumCas Then

            'priprav relatívny názov súboru v ZIP
            Dim relativnyNazovSuboru As String = nextSubor.Substring(Me.MainDirName.Length)  'vymaž adresár
            promptNastavFunc.Invoke(promptPridavamSubor & " " & datumCasVSubore.ToLocalTime().ToString())

            'zmaž existujúci záznam, ak tam je
            Dim existujuciZipZaznam As ZipArchiveEntry = zipStream.GetEntry(relativnyNazovSuboru)
            ' An Update archive can hold two entries with one name. The old entry is removed, so
            ' archiving a range again replaces it.
            If Not IsNothing(existujuciZipZaznam) Then
              existujuciZipZaznam.Delete()
            End If

            'pridaj súbor do archívu zip
            Dim zipZaznam As ZipArchiveEntry = zipStream.CreateEntry(relativnyNazovSuboru, CompressionLevel.Optimal)

            'zápis file content
            Using zipEntryStream As Stream = zipZaznam.Open()
              'kopíruj z jedného streamu do druhého v 10K
              Using log As New FileStream(nextSubor, FileMode.Open)
                ' VB array bounds are inclusive, so this buffer holds 10001 bytes.
                Dim buffer(10000) As Byte
                Do
                  Dim readedBytes As Integer = log.Read(buffer, 0, buffer.Length)
                  If readedBytes <= 0 Then Exit Do
                  zipEntryStream.Write(buffer, 0, readedBytes)
                Loop
              End Using
            End Using

            'ak treba vymaž aj súbor
            If flagVymazatOriginalnyLogSubor Then
              ' Deletion waits until the archive is closed. A cancel or failure while archiving
              ' leaves every original in place.
              listDoMazania.Add(nextSubor)
            End If

          End If

          'získaj ďalší súbor na spracovanie
          nextSubor = Me.NajdiNasledujuciSubor(nextSubor)

        Loop

      End Using
    End Using

    'ak treba, zmaž originálne súbory
    If flagVymazatOriginalnyLogSubor Then
      For Each sub_do_delete As String In listDoMazania
        If prerusOperaciuCallback.Invoke() Then Throw New OperationCanceledException()
        promptNastavFunc.Invoke(promptMazemSubor & " " & sub_do_delete)
        My.Computer.FileSystem.DeleteFile(sub_do_delete)
      Next
    End If

  End Sub
#End Region

End Class
