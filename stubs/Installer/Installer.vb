' Stand-in for the product's installer, served as the update file (-updatefileurl).
' Update saves it as update_tmp.exe and starts it; it appends a line to installer.log in the current folder and ends.
Module Installer
    Sub Main()
        IO.File.AppendAllText("installer.log", "installer stand-in ran " & Now.ToString("s") & vbLf)
    End Sub
End Module
