Imports System.Threading
Imports JalnoRia

''' <summary>Cleaning a slicer project file through Conversion.Run, as the queue does.</summary>
Public Class ConversionTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder, and Dispose deletes it recursively. This way outputs, the
    ''' Clean subfolder and any temp files from one test never meet another test's names.
    ''' </summary>
    Private ReadOnly dir As String = NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' File.Delete does nothing when the file is missing. A test can therefore call Source more
    ''' than once, and each call rewrites box.3mf from the given entries or from Project().
    ''' </summary>
    Private Function Source(Optional entries As Dictionary(Of String, String) = Nothing) As String
        Dim p = Path.Combine(dir, "box.3mf")
        File.Delete(p)
        WriteZip(p, If(entries, Project()))
        Return p
    End Function

    ''' <summary>
    ''' All five switches are set to one value, so one run drops every optional part and another
    ''' keeps every one.
    ''' </summary>
    Private Shared Function AllKept(value As Boolean) As KeepOptions
        Return New KeepOptions With {.Placement = value, .Plates = value, .Filaments = value, .Colors = value, .ObjectSettings = value}
    End Function

    <Fact>
    Public Sub PrefixCopyLosesSettingsAndTheirReferences()
        Dim src = Source()
        ' New KeepOptions() carries the defaults: placement, plates and colours are kept, while
        ' filaments and object settings are dropped.
        Dim r = Conversion.Run(src, New KeepOptions(), SaveMode.Prefix, CancellationToken.None)

        Assert.True(r.Success, r.Message?.Key)
        Assert.Equal(Path.Combine(dir, "Clean_box.3mf"), r.OutputPath)
        Dim out = ReadZip(r.OutputPath)
        For Each gone In {"Metadata/project_settings.config", "Metadata/slice_info.config", "Metadata/plate_1.gcode", "Metadata/plate_1.png"}
            Assert.False(out.ContainsKey(gone), gone)
        Next
        ' Dropped entries must also vanish from the relationships and content types, while
        ' references to kept parts stay.
        Assert.DoesNotContain("plate_1.png", out("_rels/.rels"))
        Assert.Contains("/3D/3dmodel.model", out("_rels/.rels"))
        Assert.DoesNotContain("project_settings", out("[Content_Types].xml"))
        Assert.Contains("/Metadata/model_settings.config", out("[Content_Types].xml"))
        ' The model keeps its objects and carries the cleaner's mark instead of the slicer's.
        Dim model = out("3D/3dmodel.model")
        Assert.Contains("<object id=""2""", model)
        Assert.Contains("<object id=""4""", model)
        Assert.Contains(">NORRETRA 3MF CLEANER 1.2<", model)
        Assert.DoesNotContain("SomeSlicer", model)
        Assert.Equal(2, r.Summary.Objects)
        ' Prefix mode writes a copy beside the source and leaves the source file in place.
        Assert.True(File.Exists(src))
    End Sub

    <Fact>
    Public Sub SubfolderCopyGoesIntoClean()
        Dim src = Source()
        Dim r = Conversion.Run(src, New KeepOptions(), SaveMode.Subfolder, CancellationToken.None)

        Assert.True(r.Success, r.Message?.Key)
        Assert.Equal(Path.Combine(dir, "Clean", "box.3mf"), r.OutputPath)
        Assert.False(ReadZip(r.OutputPath).ContainsKey("Metadata/project_settings.config"))
        ' The source still holds the settings entry, so only the copy in Clean was cleaned.
        Assert.True(ReadZip(src).ContainsKey("Metadata/project_settings.config"))
    End Sub

    <Fact>
    Public Sub EachKeepOptionKeepsOrDropsItsPart()
        Dim src = Source()
        ' The two runs use different save modes, giving Clean_box.3mf and Clean/box.3mf. Both
        ' outputs can then be read side by side, and neither run is pushed to a numbered name.
        Dim off = Conversion.Run(src, AllKept(False), SaveMode.Prefix, CancellationToken.None)
        Dim [on] = Conversion.Run(src, AllKept(True), SaveMode.Subfolder, CancellationToken.None)
        Assert.True(off.Success AndAlso [on].Success)
        Dim a = ReadZip(off.OutputPath), b = ReadZip([on].OutputPath)

        ' Placement: the build item transforms.
        Assert.DoesNotContain("50 50 0", a("3D/3dmodel.model"))
        Assert.Contains("50 50 0", b("3D/3dmodel.model"))
        ' Plates: the plate element, whose result pointer goes either way.
        Assert.DoesNotContain("<plate", a("Metadata/model_settings.config"))
        Assert.Contains("plater_id", b("Metadata/model_settings.config"))
        ' With Plates kept the plate survives, but its thumbnail_file pointer is a result key and
        ' goes either way.
        Assert.DoesNotContain("thumbnail_file", b("Metadata/model_settings.config"))
        ' Filaments: the preset entry and the object's filament.
        Assert.False(a.ContainsKey("Metadata/filament_settings_1.config"))
        Assert.DoesNotContain("extruder", a("Metadata/model_settings.config"))
        Assert.True(b.ContainsKey("Metadata/filament_settings_1.config"))
        Assert.Contains("extruder", b("Metadata/model_settings.config"))
        ' Colours: painted colours on the triangles of both models.
        Assert.DoesNotContain("paint_color", a("3D/Objects/object_1.model"))
        Assert.DoesNotContain("paint_color", a("3D/3dmodel.model"))
        Assert.Contains("paint_color", b("3D/Objects/object_1.model"))
        ' Object settings: overrides, painted supports and the modifier part, while names stay.
        Assert.False(a.ContainsKey("Metadata/layer_heights_profile.txt"))
        Assert.DoesNotContain("paint_supports", a("3D/Objects/object_1.model"))
        Assert.DoesNotContain("layer_config_ranges", a("Metadata/model_settings.config"))
        Assert.DoesNotContain("layer_height", a("Metadata/model_settings.config"))
        Assert.DoesNotContain("modifier_part", a("Metadata/model_settings.config"))
        Assert.DoesNotContain("objectid=""3""", a("3D/3dmodel.model"))
        ' Identity metadata such as the object's name stays even when object settings are dropped.
        Assert.Contains("value=""Cube""", a("Metadata/model_settings.config"))
        ' With object settings off, the single modifier part is dropped and counted as a setting
        ' part, leaving 2 of the 3 parts. With it on, all 3 parts remain and none is counted.
        Assert.Equal(1, off.Summary.SettingParts)
        Assert.Equal(2, off.Summary.Parts)
        Assert.True(b.ContainsKey("Metadata/layer_heights_profile.txt"))
        Assert.Contains("paint_supports", b("3D/Objects/object_1.model"))
        Assert.Contains("layer_config_ranges", b("Metadata/model_settings.config"))
        Assert.Contains("objectid=""3""", b("3D/3dmodel.model"))
        Assert.Equal(0, [on].Summary.SettingParts)
        Assert.Equal(3, [on].Summary.Parts)
    End Sub

    <Fact>
    Public Sub CleanedFileIsMarkedAndSkippedAfterwards()
        Dim src = Source()
        Dim first = Conversion.Run(src, New KeepOptions(), SaveMode.Prefix, CancellationToken.None)
        ' The output carries the cleaner's mark and the source does not. That mark is what lets
        ' Run tell them apart.
        Assert.True(Conversion.IsAlreadyCleaned(first.OutputPath, CancellationToken.None))
        Assert.False(Conversion.IsAlreadyCleaned(src, CancellationToken.None))

        ' Cleaning an output again ends as skipped with skip_already and writes nothing, so no
        ' Clean_Clean_box.3mf appears.
        Dim again = Conversion.Run(first.OutputPath, New KeepOptions(), SaveMode.Prefix, CancellationToken.None)
        Assert.True(again.Skipped)
        Assert.Equal("skip_already", again.Message.Key)
        Assert.False(File.Exists(Path.Combine(dir, "Clean_Clean_box.3mf")))

        ' A taken output name is numbered, not overwritten.
        Dim second = Conversion.Run(src, New KeepOptions(), SaveMode.Prefix, CancellationToken.None)
        ' The first run took index 1, Clean_box.3mf, so Names.Output moves on to index 2 instead
        ' of overwriting.
        Assert.Equal(Path.Combine(dir, "Clean_box (2).3mf"), second.OutputPath)
    End Sub

    <Fact>
    Public Sub FailuresComeBackAsMessagesAndLeaveNoTempFile()
        ' Failures come back as a result carrying a message key, not as exceptions.
        Assert.Equal("err_not_found", Conversion.Run(Path.Combine(dir, "none.3mf"), New KeepOptions(), SaveMode.Prefix, CancellationToken.None).Message.Key)

        File.WriteAllText(Path.Combine(dir, "text.3mf"), "not a zip at all")
        ' Text is not a ZIP archive, so opening the package throws InvalidDataException, which Run
        ' reports as err_zip_data.
        Assert.Equal("err_zip_data", Conversion.Run(Path.Combine(dir, "text.3mf"), New KeepOptions(), SaveMode.Prefix, CancellationToken.None).Message.Key)

        Dim entries = Project()
        entries.Remove("3D/3dmodel.model")
        Dim r = Conversion.Run(Source(entries), New KeepOptions(), SaveMode.Prefix, CancellationToken.None)
        Assert.Equal("err_missing_entry", r.Message.Key)
        ' The first argument names the entry that is missing.
        Assert.Equal("3D/3dmodel.model", r.Message.Args(0))

        entries = Project()
        entries("Metadata/model_settings.config") = "<?xml version=""1.0""?>" & vbLf & "<config>" & vbLf & "<object id=""2""></config>"
        r = Conversion.Run(Source(entries), New KeepOptions(), SaveMode.Prefix, CancellationToken.None)
        Assert.Equal("err_xml_line", r.Message.Key)
        Assert.Equal("Metadata/model_settings.config", r.Message.Args(0))
        Assert.Equal(3, r.Message.Args(1))

        Dim canceled As New CancellationTokenSource()
        canceled.Cancel()
        ' A token canceled before the run starts ends it as Canceled rather than Failed.
        r = Conversion.Run(Source(), New KeepOptions(), SaveMode.Prefix, canceled.Token)
        Assert.True(r.Canceled)

        Assert.False(r.Success)
        ' These checks cover every failed run above. None may leave a temp file ending in .tmp or
        ' a Clean_box.3mf output behind.
        Assert.Empty(Directory.GetFiles(dir, "*.tmp"))
        Assert.False(File.Exists(Path.Combine(dir, "Clean_box.3mf")))
    End Sub

    <Fact>
    Public Sub UnsafeEntryNamesAreCountedAndLeftOut()
        Dim entries = Project()
        ' The name climbs out of the package folder through "..". It is counted in Summary.Unsafe
        ' and left out, while an ordinary unknown entry is copied through with its content
        ' unchanged.
        entries.Add("Metadata/../../evil.txt", "x")
        entries.Add("Auxiliaries/notes.txt", "kept")
        Dim r = Conversion.Run(Source(entries), New KeepOptions(), SaveMode.Prefix, CancellationToken.None)

        Assert.True(r.Success, r.Message?.Key)
        Assert.Equal(1, r.Summary.Unsafe)
        Dim out = ReadZip(r.OutputPath)
        ' No output entry may keep a ".." segment, whatever the input held.
        Assert.DoesNotContain(out.Keys, Function(k) k.Contains(".."))
        Assert.Equal("kept", out("Auxiliaries/notes.txt"))
    End Sub
End Class
