Imports System.Text.RegularExpressions

''' <summary>
''' What slicer project files hold beyond the 3MF core: the entries and names that carry print
''' settings, filament choices, per-object overrides and slicing results. Part names are matched
''' case-insensitively, as the package compares them.
''' </summary>
Friend Module Slicer
    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant

    ''' <summary>
    ''' Always dropped: the project's print, printer and process settings, slicing results, plate
    ''' thumbnails and the embedded G-code.
    ''' </summary>
    Public ReadOnly SettingEntries As New Regex(
        "^Metadata/(project_settings\.config|slice_info\.config|Slic3r_PE\.config" &
        "|(process|machine)_settings_\d+\.config" &
        "|[^/]+\.gcode(\.md5)?|plate_\d+\.json" &
        "|(plate(_no_light)?_\d+(_small)?|top_\d+|pick_\d+)\.png)$" &
        "|^Cura/[^/]+\.cfg$", Options)

    ''' <summary>Filament presets and the filament order, kept only with Filaments.</summary>
    Public ReadOnly FilamentEntries As New Regex(
        "^Metadata/(filament_settings_\d+\.config|filament_sequence\.json)$", Options)

    ''' <summary>
    ''' Per-object overrides stored as entries of their own: variable layer heights, SLA points and
    ''' holes, and custom G-code per layer. Kept only with ObjectSettings.
    ''' </summary>
    Public ReadOnly OverrideEntries As New Regex(
        "^Metadata/(((Slic3r_PE|Prusa_Slicer)_)?(layer_heights_profile|sla_support_points|sla_drain_holes)\.txt" &
        "|custom_gcode_per_layer\.xml|Prusa_Slicer_custom_gcode_per_print_z\.xml)$", Options)

    ''' <summary>Per-object config files: objects, their parts and the plates. Filtered, not dropped.</summary>
    Public ReadOnly ObjectConfigs As New Regex(
        "^Metadata/(model_settings|Slic3r_PE_model)\.config$", Options)

    ''' <summary>Triangle attributes that hold painted colours.</summary>
    Public ReadOnly ColorPaint As New HashSet(Of String)(StringComparer.Ordinal) From {
        "paint_color", "mmu_segmentation"}

    ''' <summary>Triangle attributes that hold painted supports, seams and fuzzy skin.</summary>
    Public ReadOnly OverridePaint As New HashSet(Of String)(StringComparer.Ordinal) From {
        "paint_supports", "paint_seam", "paint_fuzzy_skin", "custom_supports", "custom_seam"}

    ''' <summary>Part subtypes that only carry settings and print nothing themselves.</summary>
    Public ReadOnly SettingParts As New HashSet(Of String)(StringComparer.Ordinal) From {
        "modifier_part", "support_blocker", "support_enforcer"}

    ''' <summary>Elements of an object config that override settings for a height range.</summary>
    Public ReadOnly OverrideElements As New HashSet(Of String)(StringComparer.Ordinal) From {
        "layer_config_ranges", "range"}

    ''' <summary>
    ''' Metadata that names and places objects, parts and plates. Kept whatever the options say.
    ''' </summary>
    Public ReadOnly IdentityKeys As New HashSet(Of String)(StringComparer.Ordinal) From {
        "name", "matrix", "source_file", "source_object_id", "source_volume_id",
        "source_offset_x", "source_offset_y", "source_offset_z", "source_in_inches",
        "volume_type", "modifier",
        "plater_id", "plater_name", "locked", "object_id", "instance_id", "identify_id"}

    ''' <summary>Metadata that points at slicing results, which are always dropped.</summary>
    Public ReadOnly ResultKeys As New HashSet(Of String)(StringComparer.Ordinal) From {
        "gcode_file", "thumbnail_file", "thumbnail_no_light_file", "top_file", "pick_file",
        "pattern_file", "pattern_bbox_file"}

    ''' <summary>Metadata that chooses filaments, kept only with Filaments.</summary>
    Public ReadOnly FilamentKeys As New HashSet(Of String)(StringComparer.Ordinal) From {
        "extruder", "filament_map_mode", "filament_maps"}
End Module
