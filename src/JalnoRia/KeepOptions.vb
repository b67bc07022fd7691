''' <summary>
''' What a cleanup keeps besides the model itself. Anything not kept is removed.
''' </summary>
Friend NotInheritable Class KeepOptions
    ''' <summary>Where each object stands on the plate (the build item transforms).</summary>
    Public Placement As Boolean = True
    ''' <summary>The plates and which objects stand on them.</summary>
    Public Plates As Boolean = True
    ''' <summary>Filament presets and the filament each object or part is printed with.</summary>
    Public Filaments As Boolean = False
    ''' <summary>Colours painted onto the triangles.</summary>
    Public Colors As Boolean = True
    ''' <summary>Per-object settings, modifier parts and painted supports or seams.</summary>
    Public ObjectSettings As Boolean = False

    ''' <summary>A copy, so a queued job keeps the choices that were in force when it was added.</summary>
    Public Function Copy() As KeepOptions
        Return DirectCast(MemberwiseClone(), KeepOptions)
    End Function
End Class
