' Shared state: an IniFile instance and a property wrapping the current thread culture, which
' decides the language Preloz returns.
Imports System.Reflection
Imports System.Threading
Imports System.Globalization

Module modMain


    Public ini_file As IniFile


    Public Property AktualnaKulturaThread As CultureInfo
        Set(ByVal value As CultureInfo)
            Thread.CurrentThread.CurrentCulture = value
        End Set
        Get
            Return Thread.CurrentThread.CurrentCulture
        End Get
    End Property


End Module
