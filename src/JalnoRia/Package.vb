Imports System.IO
Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' An opened 3MF project: the ZIP archive over the input stream. Entries are read one at a
''' time, each capped in size, and every read honours the cancellation token.
''' </summary>
Friend NotInheritable Class Package
    Implements IDisposable

    Private ReadOnly zip As ZipArchive
    Private ReadOnly cancel As CancellationToken
    ''' <summary>
    ''' Part names compare case-insensitively; a repeated name maps to its first entry.
    ''' </summary>
    Private ReadOnly byName As New Dictionary(Of String, ZipArchiveEntry)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Every entry name in archive order, repeats included.</summary>
    Public ReadOnly EntryNames As IList(Of String)

    Public Sub New(input As Stream, cancel As CancellationToken)
        Me.cancel = cancel
        cancel.ThrowIfCancellationRequested()
        ' A damaged or foreign file throws InvalidDataException here, which Conversion reports
        ' as err_zip_data. The input stays open; its owner disposes it.
        zip = New ZipArchive(input, ZipArchiveMode.Read, True)
        Dim names As New List(Of String)()
        For Each e In zip.Entries
            names.Add(e.FullName)
            If Not byName.ContainsKey(e.FullName) Then byName.Add(e.FullName, e)
        Next
        EntryNames = names.AsReadOnly()
    End Sub

    Public Function Has(name As String) As Boolean
        Return byName.ContainsKey(name)
    End Function

    ''' <summary>
    ''' The entry's bytes, failing once more than cap bytes come out, whatever size the archive
    ''' claims.
    ''' </summary>
    Public Function Open(name As String, cap As Long) As Stream
        cancel.ThrowIfCancellationRequested()
        Return New CappedStream(byName(name).Open(), name, cap, cancel)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        zip.Dispose()
    End Sub

    ''' <summary>
    ''' A read-only pass-through that counts what it hands out.
    ''' </summary>
    Private NotInheritable Class CappedStream
        Inherits Stream

        Private ReadOnly inner As Stream
        Private ReadOnly name As String
        Private ReadOnly cap As Long
        Private ReadOnly cancel As CancellationToken
        Private total As Long

        Public Sub New(inner As Stream, name As String, cap As Long, cancel As CancellationToken)
            Me.inner = inner
            Me.name = name
            Me.cap = cap
            Me.cancel = cancel
        End Sub

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            cancel.ThrowIfCancellationRequested()
            Dim n = inner.Read(buffer, offset, count)
            total += n
            ' The cap is given in MiB: 67108864 bytes gives 64.
            If total > cap Then Throw New ConvertError("err_entry_too_big", name, cap \ 1048576L)
            Return n
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return total
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Class
