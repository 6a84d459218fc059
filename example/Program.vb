Imports System.IO

''' <summary>
''' A caller's part, through the library's own classes: logs in the folder given, their search and
''' archive, and one text in each language of the localisation file.
''' </summary>
Module Program

  Function Main(args As String()) As Integer
    If args.Length <> 1 Then
      Console.WriteLine("Usage: mono TalroZa.Example.exe FOLDER_FOR_THE_LOGS")
      Return 1
    End If

    Dim log As New LogovanieDoSuboru(args(0), "log",
        LogovanieDoSuboru.E_HIERARCHIA_ADRESAROV.NajnizsiAdresarJeMesiac,
        LogovanieDoSuboru.E_PRESNOST_CASU_V_NAZVE_SUBORU.yyyyMMdd)
    log.ZapisStringNaKoniecSuboru("Example started", True)
    log.ZapisHexNaKoniecSuboru("bytes", {&HA, &HFF}, True)

    ' Today's log holds text lines, so the XML elements go into yesterday's.
    Dim vcera As DateTime = DateTime.UtcNow.AddDays(-1)
    log.ZapisElementNaKoniecXmlSuboru(vcera, "log", "<e>first</e>")
    Dim pozicia = log.ZapisElementNaKoniecXmlSuboru(vcera, "log", "<e>second</e>")
    Console.WriteLine($"Second element: {pozicia.fname}, start_pos {pozicia.start_pos}, length {pozicia.length}")

    Console.WriteLine("Newest log: " & log.NajdiNajnovsiSubor())
    Console.WriteLine("Oldest log: " & log.NajdiNajstarsiSubor())
    Console.WriteLine($"Approximate size of all logs: {log.ZistiPribliznuVelkostVsetkychLogov()} bytes")

    Dim zip As String = log.MainDirName.TrimEnd(Path.DirectorySeparatorChar) & ".zip"
    log.ZalohujLogy(DateTime.MinValue, DateTime.MaxValue, False, zip, Function() False, Sub(prompt) Console.WriteLine(prompt))
    Console.WriteLine("Archive: " & zip)

    For Each jazyk As String In LokalizaciaBase.ZistiZoznamPodporovanychJazykovVLokalizacnomSuboreIso3()
      modMain.AktualnaKulturaThread = LokalizaciaBase.ZistiKulturuPreDanyIso3Jazyk(jazyk)
      Console.WriteLine(jazyk & ": " & LokalizaciaBase.Preloz("Adding file"))
    Next
    Return 0
  End Function

End Module
