Imports JalnoRia

''' <summary>The settings the program keeps between uses.</summary>
Public Class PrefsTests
    <Fact>
    Public Sub SaveWritesEverySetting()
        Dim target = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NORRETRA 3MF CLEANER", "settings.txt")
        Dim s As New AppSettings With {.Folder = Path.Combine(Path.GetTempPath(), "in"), .Watch = False, .Mode = SaveMode.Replace, .Language = "ko"}
        s.Keep.Placement = False
        s.Keep.Filaments = True

        Prefs.Save(s)
        ' A second save replaces the file rather than failing on it.
        s.Keep.Colors = False
        Prefs.Save(s)

        Assert.Equal({"folder=" & s.Folder, "watch=0", "keep_placement=0", "keep_plates=1", "keep_filaments=1",
                      "keep_colors=0", "keep_object_settings=0", "save_mode=2", "lang=ko"}, File.ReadAllLines(target))
    End Sub
End Class
