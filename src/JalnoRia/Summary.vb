''' <summary>
''' What one cleanup removed and found, counted by Converter.
''' </summary>
Friend NotInheritable Class Summary
    ''' <summary>Dropped entries, override elements and metadata values.</summary>
    Public Removed As Integer
    ''' <summary>Entries left out because their names could escape the package.</summary>
    Public Unsafe As Integer
    ''' <summary>Components dropped because they only carried settings.</summary>
    Public SettingParts As Integer
    ''' <summary>Build items, that is objects on the plates.</summary>
    Public Objects As Integer
    ''' <summary>Parts of those objects.</summary>
    Public Parts As Integer
End Class
