''' <summary>
''' The settings file that modMain.ini_file holds. Nothing in the library calls a member of it yet.
''' </summary>
Friend Class IniFile
End Class
