Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Threading

''' <summary>
''' Temporary folders, small slicer project files written entry by entry, and a way to let the
''' dispatcher run for a while.
''' </summary>
Friend Module Fixture
    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "jalnoria-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Writes each pair as one ZIP entry named by its key, in the order the sequence yields them.
    ''' In Create mode the archive is only written out when it is disposed, so the file is complete
    ''' only once this method returns.
    ''' </summary>
    Public Sub WriteZip(target As String, entries As IEnumerable(Of KeyValuePair(Of String, String)))
        Using zip = ZipFile.Open(target, ZipArchiveMode.Create)
            For Each e In entries
                ' Each entry's writer is disposed before the next CreateEntry, because a ZIP
                ' archive in Create mode allows only one entry stream to be open at a time.
                ' UTF8Encoding(False) writes no byte order mark, so an entry holds exactly the
                ' bytes of its text; "PNG" becomes 3 bytes.
                Using w = New StreamWriter(zip.CreateEntry(e.Key).Open(), New UTF8Encoding(False))
                    w.Write(e.Value)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Every entry of a ZIP file by name, as text.</summary>
    Public Function ReadZip(source As String) As Dictionary(Of String, String)
        ' Keys are the entries' full names. If the archive holds two entries with the same name,
        ' the later one overwrites the earlier.
        Dim result As New Dictionary(Of String, String)()
        Using zip = ZipFile.OpenRead(source)
            For Each e In zip.Entries
                ' Encoding.UTF8 decodes entries written by WriteZip, which have no byte order
                ' mark. A StreamReader also detects a leading byte order mark and strips it, so
                ' the text comes back the same either way.
                Using r = New StreamReader(e.Open(), Encoding.UTF8)
                    result(e.FullName) = r.ReadToEnd()
                End Using
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' A slicer project: an assembled object of a normal part and a modifier, a painted single
    ''' mesh, settings, G-code, a plate thumbnail, filament and override entries.
    ''' </summary>
    Public Function Project() As Dictionary(Of String, String)
        ' A new dictionary is built on every call, so a test can add, change or drop entries
        ' without affecting other tests. In the root model, object 2 has no mesh and is assembled
        ' from objects 1 and 3, which both live in 3D/Objects/object_1.model. That part is found
        ' through 3D/_rels/3dmodel.model.rels. model_settings.config names 1 the normal part and 3
        ' the modifier. Object 4 is a single mesh whose triangle carries paint_color. Build
        ' transforms follow 3MF's twelve-number form, with the last three as translation, so
        ' object 2 sits at (50,50,0) and object 4 at (9,9,0).
        Return New Dictionary(Of String, String) From {
            {"[Content_Types].xml",
             "<?xml version=""1.0"" encoding=""UTF-8""?>" &
             "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types"">" &
             "<Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/>" &
             "<Default Extension=""model"" ContentType=""application/vnd.ms-package.3dmanufacturing-3dmodel+xml""/>" &
             "<Default Extension=""png"" ContentType=""image/png""/>" &
             "<Override PartName=""/Metadata/project_settings.config"" ContentType=""text/plain""/>" &
             "<Override PartName=""/Metadata/model_settings.config"" ContentType=""text/xml""/>" &
             "</Types>"},
            {"_rels/.rels",
             "<?xml version=""1.0"" encoding=""UTF-8""?>" &
             "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" &
             "<Relationship Target=""/3D/3dmodel.model"" Id=""rel-1"" Type=""http://schemas.microsoft.com/3dmanufacturing/2013/01/3dmodel""/>" &
             "<Relationship Target=""/Metadata/plate_1.png"" Id=""rel-2"" Type=""http://schemas.openxmlformats.org/package/2006/relationships/metadata/thumbnail""/>" &
             "</Relationships>"},
            {"3D/3dmodel.model",
             "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
             "<model unit=""millimeter"" xmlns=""http://schemas.microsoft.com/3dmanufacturing/core/2015/02"" xmlns:p=""http://schemas.microsoft.com/3dmanufacturing/production/2015/06"">" & vbLf &
             "<metadata name=""Application"">SomeSlicer-1.0</metadata>" &
             "<resources>" &
             "<object id=""2"" type=""model""><components>" &
             "<component p:path=""/3D/Objects/object_1.model"" objectid=""1""/>" &
             "<component p:path=""/3D/Objects/object_1.model"" objectid=""3""/>" &
             "</components></object>" &
             "<object id=""4"" type=""model""><mesh><vertices><vertex x=""0"" y=""0"" z=""0""/><vertex x=""1"" y=""0"" z=""0""/><vertex x=""0"" y=""1"" z=""0""/></vertices>" &
             "<triangles><triangle v1=""0"" v2=""1"" v3=""2"" paint_color=""8""/></triangles></mesh></object>" &
             "</resources>" &
             "<build><item objectid=""2"" transform=""1 0 0 0 1 0 0 0 1 50 50 0""/><item objectid=""4"" transform=""1 0 0 0 1 0 0 0 1 9 9 0""/></build>" &
             "</model>"},
            {"3D/_rels/3dmodel.model.rels",
             "<?xml version=""1.0"" encoding=""UTF-8""?>" &
             "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" &
             "<Relationship Target=""/3D/Objects/object_1.model"" Id=""rel-1"" Type=""http://schemas.microsoft.com/3dmanufacturing/2013/01/3dmodel""/>" &
             "</Relationships>"},
            {"3D/Objects/object_1.model",
             "<?xml version=""1.0"" encoding=""UTF-8""?>" &
             "<model unit=""millimeter"" xmlns=""http://schemas.microsoft.com/3dmanufacturing/core/2015/02""><resources>" &
             "<object id=""1"" type=""model""><mesh><vertices><vertex x=""0"" y=""0"" z=""0""/><vertex x=""1"" y=""0"" z=""0""/><vertex x=""0"" y=""1"" z=""0""/></vertices>" &
             "<triangles><triangle v1=""0"" v2=""1"" v3=""2"" paint_color=""4"" paint_supports=""8""/></triangles></mesh></object>" &
             "<object id=""3"" type=""model""><mesh><vertices><vertex x=""0"" y=""0"" z=""0""/><vertex x=""1"" y=""0"" z=""0""/><vertex x=""0"" y=""1"" z=""0""/></vertices>" &
             "<triangles><triangle v1=""0"" v2=""1"" v3=""2""/></triangles></mesh></object>" &
             "</resources><build/></model>"},
            {"Metadata/model_settings.config",
             "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
             "<config>" & vbLf &
             "<object id=""2""><metadata key=""name"" value=""Cube""/><metadata key=""extruder"" value=""2""/><metadata key=""layer_height"" value=""0.12""/>" &
             "<part id=""1"" subtype=""normal_part""><metadata key=""name"" value=""Cube""/></part>" &
             "<part id=""3"" subtype=""modifier_part""><metadata key=""name"" value=""Dense""/></part>" &
             "<layer_config_ranges><range min_z=""0"" max_z=""2""><option opt_key=""layer_height"">0.1</option></range></layer_config_ranges>" &
             "</object>" &
             "<plate><metadata key=""plater_id"" value=""1""/><metadata key=""thumbnail_file"" value=""Metadata/plate_1.png""/>" &
             "<model_instance><metadata key=""object_id"" value=""2""/></model_instance></plate>" &
             "</config>"},
            {"Metadata/project_settings.config", "{""layer_height"": ""0.2"", ""printer_model"": ""X""}"},
            {"Metadata/slice_info.config", "<config><plate><metadata key=""prediction"" value=""600""/></plate></config>"},
            {"Metadata/plate_1.gcode", "G28" & vbLf & "G1 X10" & vbLf},
            {"Metadata/plate_1.png", "PNG"},
            {"Metadata/filament_settings_1.config", "{""filament_type"": ""PLA""}"},
            {"Metadata/layer_heights_profile.txt", "object_id=2|0.2;0.1"}
        }
    End Function

    ''' <summary>Runs the dispatcher of this thread for the given time, timers included.</summary>
    Public Sub Pump(milliseconds As Integer)
        ' PushFrame runs a nested message loop on this thread until the frame's Continue becomes
        ' False. Any dispatcher timers on this thread, such as a watcher's, keep ticking
        ' meanwhile.
        Dim frame As New DispatcherFrame()
        ' The timer is created on the calling thread, so it ticks on the same dispatcher that is
        ' being pumped. Its first tick can come no earlier than the interval, so the pump lasts at
        ' least the given milliseconds.
        Dim stopper As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(milliseconds)}
        AddHandler stopper.Tick, Sub(s, e)
                                     ' Stopping the timer before releasing the frame keeps it from
                                     ' ticking again in a later pump.
                                     stopper.Stop()
                                     frame.Continue = False
                                 End Sub
        stopper.Start()
        Dispatcher.PushFrame(frame)
    End Sub
End Module
