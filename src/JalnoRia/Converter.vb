' Rewrites a 3MF package entry by entry. It always drops slicer setting parts, and depending on
' KeepOptions it also drops filament data, per-object overrides, triangle paint, plates and item
' placement. WriteTo first settles which entries are dropped and, when object settings go, which
' objects consist only of setting parts. Only after that does it stream each entry into a new
' archive, so the relationship and content-type filters can remove references to every dropped
' part. XML entries pass through FilterXml, a single-pass reader-to-writer copy. Per-kind
' predicates steer it and also fill the shared Summary and part counts. The main model gains a
' marker element that IsCleaned later looks for.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

''' <summary>Removes slicer settings from a parsed Package. What else is
''' kept (filaments, colours, object settings, plates, placement) follows
''' the keep options.</summary>
Friend NotInheritable Class Converter
    ''' <summary>
    ''' Namespace given to the marker metadata element written into the main model.
    ''' </summary>
    Private Const CoreNs As String = "http://schemas.microsoft.com/3dmanufacturing/core/2015/02"
    Private Const MarkerName As String = "Application"
    ''' <summary>
    ''' The one entry WriteTo requires; KindOf matches it case-insensitively.
    ''' </summary>
    Private Const MainModel As String = "3D/3dmodel.model"
    Private Const ContentTypes As String = "[Content_Types].xml"

    Private ReadOnly pkg As Package
    Private ReadOnly keep As KeepOptions
    ''' <summary>
    ''' Case-insensitive names of the entries left out of the output. The set is complete before any
    ''' entry is written, and IsDropped then consults it so that relationships and overrides
    ''' pointing at those entries go too.
    ''' </summary>
    Private ReadOnly dropped As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ' Objects made solely of printer-setting parts, and the number of parts
    ' of each object, counted as the model streams by.
    Private ReadOnly settingParts As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
    ''' <summary>
    ''' Keys are object ids, with "" when the id is missing. A mesh object starts at 1, each kept
    ''' component adds 1, and build items add these counts to the summary.
    ''' </summary>
    Private ReadOnly partsOf As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    ''' <summary>
    ''' One Summary shared by all filters during a WriteTo call and returned at its end.
    ''' </summary>
    Private ReadOnly sum As New Summary()

    Private Enum Kind
        Copy            ' byte-for-byte passthrough
        MainModel       ' 3D model: drop the cleaner's old mark, count objects
        MeshModel       ' 3D model: drop triangle paint
        ObjectConfig    ' per-object settings
        Rels            ' part relationships: drop targets of dropped parts
        ContentTypes    ' package manifest: drop overrides of dropped parts
    End Enum

    Public Sub New(pkg As Package, keep As KeepOptions)
        Me.pkg = pkg
        Me.keep = keep
    End Sub

    ''' <summary>
    ''' Streams the cleaned package into output and returns what was removed.
    ''' </summary>
    Public Function WriteTo(output As Stream) As Summary
        ' Fails before anything is written when the main model is absent.
        If Not pkg.Has(MainModel) Then Throw New ConvertError("err_missing_entry", MainModel)

        Dim names = pkg.EntryNames
        ' Drop decisions are made for all entries up front, because a rels or content-types entry
        ' may be written before the parts it references.
        For Each n As String In names
            If ShouldDrop(n) Then
                dropped.Add(n)
                sum.Removed += 1
            End If
        Next
        ' Only needed when object settings are removed; otherwise settingParts stays empty and no
        ' component is dropped.
        If Not keep.ObjectSettings Then FindSettingParts(names)

        ' leaveOpen True keeps output usable by the caller after disposing the archive writes its
        ' directory.
        Using zip = New ZipArchive(output, ZipArchiveMode.Create, True)
            For Each n As String In names
                If dropped.Contains(n) Then Continue For
                ' Unsafe names are counted and left out of the archive.
                If Not IsSafeName(n) Then
                    sum.Unsafe += 1
                    Continue For
                End If
                Dim entryKind As Kind = KindOf(n)
                Using dst = zip.CreateEntry(n, CompressionLevel.Optimal).Open()
                    Select Case entryKind
                        Case Kind.MainModel : FilterModel(n, dst, True)
                        Case Kind.MeshModel : FilterModel(n, dst, False)
                        Case Kind.ObjectConfig : FilterObjectConfig(n, dst)
                        Case Kind.Rels : FilterRels(n, dst)
                        Case Kind.ContentTypes : FilterContentTypes(n, dst)
                        Case Else
                            ' Everything else is copied unchanged; the second argument is the read
                            ' cap handed to Package.Open.
                            Using src = pkg.Open(n, 536870912L)
                                src.CopyTo(dst)
                            End Using
                    End Select
                End Using
            Next
        End Using
        Return sum
    End Function

    Private Function ShouldDrop(n As String) As Boolean
        ' Setting entries are removed whatever the options; filament and override entries go only
        ' when their keep flag is off.
        If Slicer.SettingEntries.IsMatch(n) Then Return True
        If Not keep.Filaments AndAlso Slicer.FilamentEntries.IsMatch(n) Then Return True
        If Not keep.ObjectSettings AndAlso Slicer.OverrideEntries.IsMatch(n) Then Return True
        Return False
    End Function

    Private Function KindOf(n As String) As Kind
        ' Order matters here. The main model is matched before the generic .model test, so it is
        ' always filtered for the marker even when every keep option is on, and .rels is tested
        ' before the object-config pattern.
        If String.Equals(n, MainModel, StringComparison.OrdinalIgnoreCase) Then Return Kind.MainModel
        If String.Equals(n, ContentTypes, StringComparison.OrdinalIgnoreCase) Then Return Kind.ContentTypes
        If n.EndsWith(".rels", StringComparison.OrdinalIgnoreCase) Then Return Kind.Rels
        If Slicer.ObjectConfigs.IsMatch(n) Then Return Kind.ObjectConfig
        ' Other models are rewritten only when some triangle paint must go; with colours and
        ' object settings both kept they are copied byte for byte.
        If n.EndsWith(".model", StringComparison.OrdinalIgnoreCase) _
                AndAlso (Not keep.Colors OrElse Not keep.ObjectSettings) Then Return Kind.MeshModel
        Return Kind.Copy
    End Function

    ''' <summary>
    ''' Rejects absolute or traversal part names ("3D/../evil.model"), empty
    ''' segments and control characters; a malicious name must not reach
    ''' the output archive.
    ''' </summary>
    Private Shared Function IsSafeName(n As String) As Boolean
        ' Example: "3D/a.model" passes. "3D//a.model" and "3D/" fail on the empty segment, and
        ' "C:x" fails on the colon.
        If n.Length = 0 OrElse n.StartsWith("/", StringComparison.Ordinal) _
                OrElse n.Contains("\") OrElse n.Contains(":") Then Return False
        If n.Any(Function(ch) Char.IsControl(ch)) Then Return False
        Return Not n.Split("/"c).Any(Function(seg) seg.Length = 0 OrElse seg = "." OrElse seg = "..")
    End Function

    ''' <summary>
    ''' Finds objects made solely of printer-setting parts, so the elements
    ''' referencing them (components) can be removed and no dangling
    ''' object reference is left behind.
    ''' </summary>
    Private Sub FindSettingParts(names As IList(Of String))
        For Each n As String In names
            If Not Slicer.ObjectConfigs.IsMatch(n) Then Continue For
            ' Layout is ignored here because only element structure is read.
            ReadXml(n, 67108864L,
                Sub(r)
                    Dim objectId As String = Nothing
                    Do While r.Read()
                        If r.NodeType <> XmlNodeType.Element Then Continue Do
                        ' Each depth-1 element resets the current object, so only parts directly
                        ' inside an object element are considered.
                        If r.Depth = 1 Then objectId = If(r.LocalName = "object", r.GetAttribute("id"), Nothing)
                        ' A part counts when its subtype is in Slicer.SettingParts; a missing
                        ' subtype is treated as "".
                        If r.Depth <> 2 OrElse objectId Is Nothing OrElse r.LocalName <> "part" _
                                OrElse Not Slicer.SettingParts.Contains(If(r.GetAttribute("subtype"), "")) Then Continue Do
                        Dim partIds As HashSet(Of String) = Nothing
                        If Not settingParts.TryGetValue(objectId, partIds) Then
                            partIds = New HashSet(Of String)(StringComparer.Ordinal)
                            settingParts.Add(objectId, partIds)
                        End If
                        ' Part ids are recorded per config object; a missing id is stored as "",
                        ' and duplicates collapse in the set.
                        partIds.Add(If(r.GetAttribute("id"), ""))
                    Loop
                End Sub, False)
        Next
    End Sub

    Private Sub FilterModel(n As String, dst As Stream, isMain As Boolean)
        FilterXml(n, 2147483648L, dst,
            Function(r, path)
                ' For other models every element is kept and only the attribute filter acts.
                If Not isMain Then Return True

                ' Names.Count 1 means a direct child of the root. Any existing marker is dropped
                ' so the newly written one is not duplicated.
                If path.Names.Count = 1 AndAlso r.LocalName = "metadata" AndAlso
                        r.GetAttribute("name") = MarkerName Then Return False

                Select Case r.LocalName
                    Case "object"
                        ' Reset to 0 when the object opens; a mesh raises it to 1 and each kept
                        ' component adds one.
                        If path.Parent = "resources" Then partsOf(If(r.GetAttribute("id"), "")) = 0
                    Case "mesh"
                        If path.Parent = "object" Then partsOf(If(path.ParentId, "")) = 1
                    Case "component"
                        ' Drop components that reference a settings-only object; a
                        ' component of a kept object counts as its part.
                        Dim parentId As String = If(path.Ids.Count >= 2, path.Ids(path.Ids.Count - 2), Nothing)
                        Dim setIds As HashSet(Of String) = Nothing
                        If parentId IsNot Nothing AndAlso settingParts.TryGetValue(parentId, setIds) _
                                AndAlso setIds.Contains(If(r.GetAttribute("objectid"), "")) Then
                            sum.SettingParts += 1
                            Return False
                        End If
                        If parentId IsNot Nothing AndAlso partsOf.ContainsKey(parentId) Then partsOf(parentId) += 1
                    Case "item"
                        ' Items are totalled as they stream, so an item whose object was not seen
                        ' earlier adds zero parts.
                        If path.Parent = "build" Then
                            sum.Objects += 1
                            Dim count As Integer = 0
                            If partsOf.TryGetValue(If(r.GetAttribute("objectid"), ""), count) Then sum.Parts += count
                        End If
                End Select
                Return True
            End Function,
            Function(element, r)
                ' The attribute filter removes paint attributes on triangles according to the
                ' colour and object-settings options.
                If element = "triangle" Then
                    If Not keep.Colors AndAlso Slicer.ColorPaint.Contains(r.LocalName) Then Return False
                    If Not keep.ObjectSettings AndAlso Slicer.OverridePaint.Contains(r.LocalName) Then Return False
                ElseIf isMain AndAlso element = "item" AndAlso r.LocalName = "transform" _
                        AndAlso r.NamespaceURI.Length = 0 Then
                    Return keep.Placement
                End If
                Return True
            End Function,
            Sub(r, w, path)
                ' Leave a clear mark on a newly cleaned file, so a repeat
                ' conversion is recognised instead of silently passing
                ' through. Inserted right after <model>, the first element,
                ' so the mark sits in the file's header section.
                If isMain Then
                    ' afterStart runs before the element is pushed, so Count 0 means the root
                    ' element and the marker becomes its first child.
                    If path.Names.Count <> 0 Then Return
                    w.WriteStartElement("metadata", CoreNs)
                    w.WriteAttributeString("name", MarkerName)
                    w.WriteString("NORRETRA 3MF CLEANER 1.2")
                    w.WriteEndElement()
                End If
            End Sub)
    End Sub

    Private Sub FilterObjectConfig(n As String, dst As Stream)
        ' Every attribute survives.
        FilterXml(n, 67108864L, dst,
            Function(r, path)
                Dim name As String = r.LocalName
                ' Plates directly under the root follow keep.Plates; deeper plate elements fall
                ' through to the later tests.
                If name = "plate" AndAlso path.Names.Count = 1 Then Return keep.Plates
                ' Setting-subtype parts are skipped whole, with their children, without adding to
                ' Removed.
                If name = "part" AndAlso Not keep.ObjectSettings AndAlso
                        Slicer.SettingParts.Contains(If(r.GetAttribute("subtype"), "")) Then Return False
                If Slicer.OverrideElements.Contains(name) AndAlso Not keep.ObjectSettings Then
                    sum.Removed += 1
                    Return False
                End If
                ' Metadata with no key or with an identity key always stays.
                If name = "metadata" Then
                    Dim key As String = r.GetAttribute("key")
                    If key Is Nothing OrElse Slicer.IdentityKeys.Contains(key) Then Return True
                    ' Result keys are always dropped, filament keys follow keep.Filaments, and
                    ' every other key follows keep.ObjectSettings. Example: with filaments kept
                    ' and object settings off, a filament key stays while a plain override key is
                    ' removed and counted.
                    Dim keepIt As Boolean = Not Slicer.ResultKeys.Contains(key) AndAlso
                        (If(Slicer.FilamentKeys.Contains(key), keep.Filaments, keep.ObjectSettings))
                    If Not keepIt Then sum.Removed += 1
                    Return keepIt
                End If
                Return True
            End Function,
            Function(element, r) True, Nothing)
    End Sub

    Private Sub FilterRels(n As String, dst As Stream)
        ' Example: "3D/_rels/3dmodel.model.rels" gives baseDir "3D/". The root "_rels/.rels"
        ' contains no "/_rels/", so it resolves against "".
        Dim slash As Integer = n.LastIndexOf("/_rels/", StringComparison.OrdinalIgnoreCase)
        Dim baseDir As String = If(slash < 0, "", n.Substring(0, slash + 1))
        ' Non-Relationship elements and external targets always stay; an internal target is
        ' removed when it resolves to a dropped entry.
        FilterXml(n, 67108864L, dst,
            Function(r, path) r.LocalName <> "Relationship" OrElse
                r.GetAttribute("TargetMode") = "External" OrElse
                Not IsDropped(baseDir, If(r.GetAttribute("Target"), "")),
            Function(element, r) True, Nothing)
    End Sub

    Private Sub FilterContentTypes(n As String, dst As Stream)
        ' Only Override elements are tested. PartName starts at the package root, so the empty
        ' base suffices, and Default elements are kept.
        FilterXml(n, 67108864L, dst,
            Function(r, path) Not (r.LocalName = "Override" AndAlso IsDropped("", If(r.GetAttribute("PartName"), ""))),
            Function(element, r) True, Nothing)
    End Sub

    ''' <summary>
    ''' A dropped part's gone; references to it must go too. Both the ZIP
    ''' name and percent-decoded form count, so encoded names can't sneak past.
    ''' </summary>
    Private Function IsDropped(baseDir As String, target As String) As Boolean
        ' Backslashes become slashes before matching.
        Dim t As String = target.Replace("\"c, "/"c)
        Dim decoded As String = Nothing
        ' A target that cannot be unescaped is checked only in its raw form.
        Try
            decoded = Uri.UnescapeDataString(t)
        Catch ex As UriFormatException
        End Try
        ' Example: "/3D/a%20b.xml" is checked as "3D/a%20b.xml" and as "3D/a b.xml". The dropped
        ' set ignores case, so case differences do not matter.
        Return dropped.Contains(ResolvePart(baseDir, t)) OrElse
               (decoded IsNot Nothing AndAlso dropped.Contains(ResolvePart(baseDir, decoded)))
    End Function

    Private Shared Function ResolvePart(baseDir As String, t As String) As String
        ' A leading slash means the package root; otherwise the target is relative to the rels
        ' file's folder.
        Dim full As String = If(t.StartsWith("/", StringComparison.Ordinal), t.Substring(1), baseDir & t)
        Dim parts As New List(Of String)()
        For Each seg As String In full.Split("/"c)
            ' A ".." above the root is discarded rather than failing. For example, base "3D/" with
            ' "../x/y" resolves to "x/y", and with "../../y" to "y".
            If seg = ".." Then
                If parts.Count > 0 Then parts.RemoveAt(parts.Count - 1)
            ElseIf seg.Length > 0 AndAlso seg <> "." Then
                parts.Add(seg)
            End If
        Next
        Return String.Join("/", parts)
    End Function

    Private Shared Function ReaderSettings(keepLayout As Boolean) As XmlReaderSettings
        ' DTDs and external resolution are refused and entity expansion is capped. keepLayout
        ' keeps whitespace, comments and processing instructions so FilterXml can copy them.
        Return New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .IgnoreWhitespace = Not keepLayout,
            .IgnoreComments = Not keepLayout,
            .IgnoreProcessingInstructions = Not keepLayout,
            .MaxCharactersFromEntities = 1024,
            .CloseInput = True
        }
    End Function

    Private Sub ReadXml(entry As String, cap As Long, body As Action(Of XmlReader), Optional keepLayout As Boolean = False)
        ' Only XmlException is translated; it becomes a ConvertError naming the entry and, when
        ' known, the line.
        Try
            Using st = pkg.Open(entry, cap)
                Using r = XmlReader.Create(st, ReaderSettings(keepLayout))
                    body(r)
                End Using
            End Using
        Catch ex As XmlException
            Throw If(ex.LineNumber > 0,
                New ConvertError("err_xml_line", entry, ex.LineNumber),
                New ConvertError("err_xml", entry))
        End Try
    End Sub

    ' Copies a document, dropping elements keepElement rejects and
    ' attributes keepAttribute rejects, writing the rest untouched. The
    ' path lets the predicates know whether the element has a parent and
    ' what the parent is; afterStart writes children before the source's
    ' children.
    Private Sub FilterXml(entry As String, cap As Long, dst As Stream,
                          keepElement As Func(Of XmlReader, XmlPath, Boolean),
                          keepAttribute As Func(Of String, XmlReader, Boolean),
                          afterStart As Action(Of XmlReader, XmlWriter, XmlPath))
        ' UTF-8 without BOM and no reindenting. CloseOutput False leaves closing dst to the Using
        ' in WriteTo.
        Dim settings As New XmlWriterSettings() With {
            .Encoding = New UTF8Encoding(False),
            .Indent = False,
            .NewLineHandling = NewLineHandling.None,
            .CloseOutput = False
        }
        ' keepLayout True so comments, whitespace and processing instructions reach the copy loop.
        ReadXml(entry, cap,
            Sub(r)
                Dim path As New XmlPath()
                Using w = XmlWriter.Create(dst, settings)
                    ' The writer emits its own declaration; the source's declaration node matches
                    ' no case below and is not copied.
                    w.WriteStartDocument()
                    ' Primes the reader. Every case ends with the Read at the bottom, except a
                    ' rejected element, where Skip has already moved past its subtree.
                    r.Read()
                    Do While Not r.EOF
                        Select Case r.NodeType
                            Case XmlNodeType.Element
                                If Not keepElement(r, path) Then
                                    r.Skip()
                                    Continue Do
                                End If
                                ' Captured before the attribute walk moves the reader off the
                                ' element.
                                Dim empty As Boolean = r.IsEmptyElement
                                Dim name As String = r.LocalName
                                Dim id As String = r.GetAttribute("id")
                                w.WriteStartElement(r.Prefix, name, r.NamespaceURI)
                                If r.MoveToFirstAttribute() Then
                                    Do
                                        If keepAttribute(name, r) Then w.WriteAttributeString(r.Prefix, r.LocalName, r.NamespaceURI, r.Value)
                                    Loop While r.MoveToNextAttribute()
                                    ' Returns to the element node so afterStart and the next Read
                                    ' start from the element, not an attribute.
                                    r.MoveToElement()
                                End If
                                If afterStart IsNot Nothing Then afterStart(r, w, path)
                                ' An empty element yields no EndElement node, so it is closed here
                                ' and never pushed. Otherwise the path is pushed now and popped at
                                ' its EndElement, which keeps Names and Ids in step.
                                If empty Then
                                    w.WriteEndElement()
                                Else
                                    path.Names.Add(name)
                                    path.Ids.Add(id)
                                End If
                            Case XmlNodeType.EndElement
                                ' WriteFullEndElement keeps the open/close form for elements that
                                ' were non-empty in the source, even when all their children were
                                ' dropped.
                                w.WriteFullEndElement()
                                path.Names.RemoveAt(path.Names.Count - 1)
                                path.Ids.RemoveAt(path.Ids.Count - 1)
                            Case XmlNodeType.Text
                                w.WriteString(r.Value)
                            Case XmlNodeType.CDATA
                                w.WriteCData(r.Value)
                            Case XmlNodeType.Whitespace, XmlNodeType.SignificantWhitespace
                                w.WriteWhitespace(r.Value)
                            Case XmlNodeType.Comment
                                w.WriteComment(r.Value)
                            Case XmlNodeType.ProcessingInstruction
                                w.WriteProcessingInstruction(r.Name, r.Value)
                        End Select
                        r.Read()
                    Loop
                    w.WriteEndDocument()
                End Using
            End Sub, True)
    End Sub

    ''' <summary>Whether a cleaned file bears the cleaner's mark.</summary>
    Public Shared Function IsCleaned(pkg As Package) As Boolean
        If Not pkg.Has(MainModel) Then Return False
        Try
            Using st = pkg.Open(MainModel, 2147483648L)
                Using r = XmlReader.Create(st, ReaderSettings(False))
                    ' MoveToContent reaches the root, and the Read enters its first child.
                    r.MoveToContent()
                    r.Read()
                    Do While Not r.EOF
                        ' Only top-level children are examined, in order. The first non-metadata
                        ' one ends the search, so the marker must sit among the leading metadata,
                        ' where FilterModel puts it.
                        If r.NodeType = XmlNodeType.Element AndAlso r.Depth = 1 Then
                            If r.LocalName <> "metadata" Then Return False
                            ' The prefix test accepts any text after the marker's fixed part.
                            If r.GetAttribute("name") = MarkerName AndAlso Not r.IsEmptyElement Then Return r.ReadElementContentAsString().StartsWith("NORRETRA 3MF CLEANER", StringComparison.Ordinal)
                            r.Skip()
                        Else
                            r.Read()
                        End If
                    Loop
                End Using
            End Using
        Catch ex As XmlException
            ' Unreadable XML is treated as not cleaned.
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Parallel stacks of the current element's open ancestors; an Ids entry is Nothing for an
    ''' element without an id.
    ''' </summary>
    Private NotInheritable Class XmlPath
        Public ReadOnly Names As New List(Of String)()
        Public ReadOnly Ids As New List(Of String)()

        Public ReadOnly Property Parent As String
            Get
                Return If(Names.Count = 0, Nothing, Names(Names.Count - 1))
            End Get
        End Property

        Public ReadOnly Property ParentId As String
            Get
                Return If(Ids.Count = 0, Nothing, Ids(Ids.Count - 1))
            End Get
        End Property
    End Class
End Class

''' <summary>
''' Plain holder for one run's flags, output and backup paths, Summary and message; it has no logic.
''' </summary>
Friend NotInheritable Class Outcome
    Public Success As Boolean
    Public Canceled As Boolean
    Public Skipped As Boolean
    Public OutputPath As String
    Public BackupPath As String
    Public Summary As Summary
    Public Message As Msg
End Class
