Imports System.Globalization
Imports Xunit

''' <summary>
''' Preloz follows modMain.AktualnaKulturaThread, so each test that changes it restores the original
''' in Finally.
''' </summary>
Public Class LokalizaciaBaseTests

  <Fact>
  Public Sub Preloz_DavaTextVJazykuKultury()
    Dim povodna As CultureInfo = modMain.AktualnaKulturaThread
    Try
      modMain.AktualnaKulturaThread = New CultureInfo("en-US")
      Assert.Equal("Adding file", LokalizaciaBase.Preloz("Adding file"))

      modMain.AktualnaKulturaThread = LokalizaciaBase.ZistiKulturuPreDanyIso3Jazyk("slk")
      Assert.Equal("Pridávam súbor", LokalizaciaBase.Preloz("Adding file"))
      ' Extra arguments fill numbered placeholders, and {newline} becomes vbCrLf.
      Assert.Equal("Nie je v súbore 7", LokalizaciaBase.Preloz("Nie je v súbore {0}", "7"))
      Assert.Equal("a" & vbCrLf & "b", LokalizaciaBase.Preloz("a{newline}b"))
      Assert.Equal("", LokalizaciaBase.Preloz(""))
    Finally
      modMain.AktualnaKulturaThread = povodna
    End Try
  End Sub

  <Fact>
  Public Sub Jazyky_SuZLokalizacnehoSuboru()
    Assert.Equal({"slk", "eng"}, LokalizaciaBase.ZistiZoznamPodporovanychJazykovVLokalizacnomSuboreIso3())

    Dim slovencina As CultureInfo = LokalizaciaBase.ZistiKulturuPreDanyIso3Jazyk("slk")
    Assert.Equal("sk", slovencina.Name)
    Assert.True(slovencina.IsNeutralCulture)
    ' An ISO 639-3 code missing from the localisation file falls back to the very
    ' CultureInfo.CurrentCulture instance.
    Assert.Same(CultureInfo.CurrentCulture, LokalizaciaBase.ZistiKulturuPreDanyIso3Jazyk("deu"))
  End Sub

End Class
