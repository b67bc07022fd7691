''' <summary>
''' Lists the processing states one entry can be in.
''' </summary>
Public Enum EntryState
    Waiting
    Working
    Done
    Skipped
    Failed
    Canceled
End Enum

Friend Enum SaveMode
    Prefix
    Subfolder
    Replace
End Enum
