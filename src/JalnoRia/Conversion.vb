' Converts one package file and saves the result without ever leaving a half-written file in
' place. Run checks the source, opens it as a Package, skips files Converter reports as already
' cleaned, and writes the conversion to a temp file stamped with the source's timestamps. It then
' hands the temp file to ReplaceOriginal or Place according to the SaveMode. The temp path is the
' one piece of shared state: the Finally block deletes the file until ownership passes to the
' saved output. Describe turns every exception into an Outcome message, so callers get a result
' rather than an exception.
Imports System.Runtime.InteropServices

Friend Module Conversion

    Public Function Run(source As String, keep As KeepOptions, mode As SaveMode, cancel As System.Threading.CancellationToken) As Outcome
        ' Nothing means this run owns no temp file, so the Finally block has nothing to delete.
        Dim temp As String = Nothing

        Try
            Dim info As New IO.FileInfo(source)
            If Not info.Exists Then Return Failed("err_not_found")
            ' The limit is 1024 × 1024 × 1024 = 1073741824 bytes, and 1024 is passed as the
            ' message argument.
            If info.Length > 1024L * 1024L * 1024L Then Return Failed("err_file_too_big", 1024L)

            Dim tempName As String = Names.Temp(source)
            Dim summary As Summary = Nothing

            Using input As New IO.FileStream(source, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 65536)
                ' Both times are read before conversion and applied only after the output stream
                ' closes, so no later write can change the copied last-write time.
                Dim created As Date = IO.File.GetCreationTimeUtc(source)
                Dim modified As Date = IO.File.GetLastWriteTimeUtc(source)

                Using package As New Package(input, cancel)
                    If Converter.IsCleaned(package) Then
                        ' Returning here happens before any temp file exists, so the skip leaves
                        ' nothing behind.
                        Return New Outcome With {.Skipped = True, .Message = New Msg("skip_already")}
                    End If

                    ' CreateNew fails if the temp name already exists instead of overwriting it.
                    ' temp is set only once this run has created the file, so the Finally block
                    ' never deletes a file that was already there.
                    Using output As New IO.FileStream(tempName, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 65536)
                        temp = tempName
                        summary = New Converter(package, keep).WriteTo(output)
                    End Using
                End Using

                IO.File.SetCreationTimeUtc(temp, created)
                IO.File.SetLastWriteTimeUtc(temp, modified)
            End Using

            ' This is the last cancel point before the source or destination is touched; a cancel
            ' here reaches Describe as Canceled, and the Finally block removes the temp file.
            cancel.ThrowIfCancellationRequested()

            Dim outcome As New Outcome With {.Success = True, .Summary = summary}
            If mode = SaveMode.Replace Then
                outcome.OutputPath = source
                outcome.BackupPath = ReplaceOriginal(temp, source)
            Else
                outcome.OutputPath = Place(temp, source, mode)
            End If
            ' The temp file now lives at the output path, so clearing temp stops the Finally block
            ' from deleting the saved result.
            temp = Nothing
            Return outcome

        Catch ex As Exception
            Return Describe(ex)

        Finally
            If temp IsNot Nothing Then
                Try
                    ' Cleanup errors are swallowed so they cannot replace the outcome already
                    ' chosen.
                    IO.File.Delete(temp)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Any error, or a file over the same 1 GiB limit Run uses, yields False, so unreadable files
    ''' count as not cleaned.
    ''' </summary>
    Public Function IsAlreadyCleaned(source As String, cancel As System.Threading.CancellationToken) As Boolean
        Try
            Using stream As New IO.FileStream(source, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 65536)
                If stream.Length > 1024L * 1024L * 1024L Then Return False

                Using package As New Package(stream, cancel)
                    Return Converter.IsCleaned(package)
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function Place(temp As String, source As String, mode As SaveMode) As String
        If mode = SaveMode.Subfolder Then
            ' For Subfolder, the "Clean" directory beside the source is created first;
            ' CreateDirectory does nothing if it already exists.
            IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetDirectoryName(source), "Clean"))
        End If

        For index As Integer = 1 To 99
            Dim candidate As String = Names.Output(source, mode, index)
            If IO.File.Exists(candidate) OrElse IO.Directory.Exists(candidate) Then Continue For

            Try
                ' If another process takes candidate between the check and the move, the
                ' IOException filter moves on to the next index; any other failure propagates to
                ' Run.
                IO.File.Move(temp, candidate)
                Return candidate
            Catch ex As IO.IOException When IO.File.Exists(candidate)
            End Try
        Next index
        Throw New ConvertError("err_no_name", 99)
    End Function

    Private Function ReplaceOriginal(temp As String, source As String) As String
        ' On a fixed local drive the original goes to the recycle bin and no backup path is
        ' returned (Nothing); otherwise it is renamed to the first free numbered backup.
        If HasRecycleBin(source) Then
            If Not Recycle(source) Then Throw New ConvertError("err_recycle")
            IO.File.Move(temp, source)
            Return Nothing
        End If

        For index As Integer = 1 To 99
            Dim backup As String = Names.Backup(source, index)
            If IO.File.Exists(backup) OrElse IO.Directory.Exists(backup) Then Continue For

            ' The source is moved aside first to free its name; if this move throws, nothing has
            ' changed yet.
            IO.File.Move(source, backup)
            Try
                IO.File.Move(temp, source)
            Catch
                Try
                    IO.File.Move(backup, source)
                Catch
                End Try
                ' The original move error is rethrown even if restoring the backup also failed.
                Throw
            End Try
            Return backup
        Next index
        Throw New ConvertError("err_no_name", 99)
    End Function

    Private Function HasRecycleBin(fullPath As String) As Boolean
        Dim root As String = IO.Path.GetPathRoot(fullPath)
        ' A relative path (empty root) or a UNC root starting with "\\" is treated as having no
        ' recycle bin.
        If String.IsNullOrEmpty(root) OrElse root.StartsWith("\\", StringComparison.Ordinal) Then Return False
        Try
            Return New IO.DriveInfo(root).DriveType = IO.DriveType.Fixed
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function Recycle(fullPath As String) As Boolean
        Dim op As New ShFileOp With {
            .Func = &H3UI,
            .From = fullPath & ChrW(0),
            .Flags = &H454US
        }
        ' Success needs a zero return, no abort flag, and the source really gone from disk.
        Return SHFileOperation(op) = 0 AndAlso op.Aborted = 0 AndAlso Not IO.File.Exists(fullPath)
    End Function

    Private Function Failed(key As String, ParamArray args As Object()) As Outcome
        Return New Outcome With {.Message = New Msg(key, args)}
    End Function

    Private Function Describe(ex As Exception) As Outcome
        ' Order matters: PathTooLongException is tested before IOException because it derives from
        ' it.
        If TypeOf ex Is ConvertError Then Return New Outcome With {.Message = DirectCast(ex, ConvertError).Info}
        If TypeOf ex Is OperationCanceledException Then Return New Outcome With {.Canceled = True, .Message = New Msg("msg_canceled")}
        If TypeOf ex Is IO.InvalidDataException Then Return Failed("err_zip_data")
        If TypeOf ex Is IO.PathTooLongException Then Return Failed("err_path_long")
        If TypeOf ex Is UnauthorizedAccessException Then Return Failed("err_access")
        If TypeOf ex Is IO.IOException Then
            ' The low 16 bits of HResult are compared, so 0x80070020 gives 32 and maps to
            ' err_in_use.
            Dim code As Integer = ex.HResult And &HFFFF
            If code = 32 OrElse code = 33 Then Return Failed("err_in_use")
            If code = 39 OrElse code = 112 Then Return Failed("err_disk_full")
            Return Failed("err_io", ex.Message)
        End If
        If TypeOf ex Is OutOfMemoryException Then Return Failed("err_memory")
        Return Failed("err_unexpected", ex.GetType().Name & ": " & ex.Message)
    End Function

    ''' <summary>
    ''' Sequential Unicode layout makes the fields marshal in declaration order as the structure
    ''' SHFileOperationW reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure ShFileOp
        Public Hwnd As IntPtr
        Public Func As UInteger
        Public From As String
        Public [To] As String
        Public Flags As UShort
        Public Aborted As Integer
        Public NameMappings As IntPtr
        Public ProgressTitle As String
    End Structure

    <DllImport("shell32.dll", EntryPoint:="SHFileOperationW", CharSet:=CharSet.Unicode)>
    Private Function SHFileOperation(ByRef op As ShFileOp) As Integer
    End Function

End Module
