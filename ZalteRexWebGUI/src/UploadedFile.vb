Imports ZalteRex.Common

Public Class UploadedFile

    Private _fName As String
    Private _contType As String  'The content type of the file (e.g., "image/gif")
    Private _size As Long 'file size in bytes
    Private _cont() As Byte 'The file byte stream

    ''' <summary>
    ''' Set only by SaveAsTemporaryFile, and Nothing until then; DestFileName below is likewise set
    ''' only by SaveDirectly.
    ''' </summary>
    Private _tempFileName As String
    Private DestFileName As String

    ''' <summary>
    ''' Chunk size for the save loops, so no more than this many bytes are held in memory per pass.
    ''' </summary>
    Protected Const fileBlock As Integer = 1024000


    Public ReadOnly Property DestinationFName As String
        Get
            Return Me.DestFileName
        End Get
    End Property

    Public ReadOnly Property TempFileName() As String
        Get
            Return _tempFileName
        End Get
    End Property

    Public Sub New()
        'nothing
    End Sub

    ''' <summary>
    ''' The size arrives as a string; CLng throws if it is not numeric.
    ''' </summary>
    Public Sub New(ByVal fn As String, ByVal ct As String, ByVal sz As String)
        _fName = fn
        _contType = ct
        _size = CLng(sz)
    End Sub

    Public Sub ReadFileFromInputStream(ByRef fs As IO.Stream)
        ' Sizes the buffer from the stream length, so the stream must report Length; an empty
        ' stream gives a zero-length array and the loop is skipped.
        ReDim _cont(CInt(fs.Length) - 1)
        Dim total As Integer = 0
        Do While total < _cont.Length
            Dim n As Integer = fs.Read(_cont, total, _cont.Length - total)
            ' Stops early if the stream ends before Length bytes, leaving the rest of the buffer
            ' zero.
            If n <= 0 Then Exit Do
            total += n
        Loop
    End Sub

    Public Sub ReadFileFromDisk(ByVal path As String)
        'use when you want the contents of a file
        Dim fs As New System.IO.FileStream(path & "\" & System.IO.Path.GetFileName(Me.FileName), System.IO.FileMode.Open)
        ReDim _cont(CInt(fs.Length) - 1)
        fs.Read(_cont, 0, CInt(fs.Length))
        fs.Close()
    End Sub

    Public Sub ReadFileFromTemporaly()
        'use when you want the contents of a file
        Dim temporaryFname As String = ZalteRex.Common.Configuration.RootFolder & System.IO.Path.GetFileName(FileName)

        ' Rebuilds the same name SaveAsTemporaryFile writes, so FileName and the session must not
        ' change between the two calls.
        temporaryFname &= "." & System.Web.HttpContext.Current.Session.SessionID
        Dim fs As New System.IO.FileStream(temporaryFname, System.IO.FileMode.Open)
        ReDim _cont(CInt(fs.Length) - 1)
        fs.Read(_cont, 0, CInt(fs.Length))
        fs.Close()
    End Sub

    Public Sub SaveDirectly(ByRef fs As IO.Stream, ByVal destPath As String)
        Dim br As New System.IO.BinaryReader(fs)
        Dim dir As New IO.DirectoryInfo(destPath) 'needs a directory
        If Not dir.Exists Then
            dir.Create()
        End If

        ' GetFileName keeps only the last segment of the client-supplied name before it is joined
        ' to destPath.
        Dim destFile As String = destPath & "\" & System.IO.Path.GetFileName(Me.FileName)
        Me.DestFileName = destFile
        Dim fstream As New System.IO.FileStream(destFile, System.IO.FileMode.Create)
        Dim bw As New System.IO.BinaryWriter(fstream)
        Try
            Do

                Dim arBytes() As Byte

                Try

                    arBytes = br.ReadBytes(Me.fileBlock)
                    bw.Write(arBytes)

                    ' ReadBytes returns fewer than fileBlock bytes only at end of stream. A
                    ' 2,500,000-byte stream is written as 1,024,000, then 1,024,000, then 452,000,
                    ' and the loop exits on the third pass. For an exact multiple of fileBlock, a
                    ' final empty read writes nothing and exits.
                    If arBytes.Length < Me.fileBlock Then Exit Do

                Finally

                    arBytes = Nothing

                End Try
            Loop
        Finally
            ' Closing the writer closes the file, and closing the reader closes the caller's input
            ' stream too.
            bw.Close()
            br.Close()
        End Try

    End Sub


    Public Sub SaveAsTemporaryFile(ByRef fs As IO.Stream)
        Dim br As New System.IO.BinaryReader(fs)

        ' RootFolder is joined with no separator, so any trailing separator must come from its
        ' value. The session ID suffix keeps different sessions uploading the same name apart.
        Me._tempFileName = ZalteRex.Common.Configuration.RootFolder & System.IO.Path.GetFileName(Me.FileName) & "." & System.Web.HttpContext.Current.Session.SessionID

        Dim fstream As New System.IO.FileStream(Me._tempFileName, System.IO.FileMode.Create)
        Dim bw As New System.IO.BinaryWriter(fstream)
        Try
            Do

                Dim arBytes() As Byte

                Try

                    arBytes = br.ReadBytes(Me.fileBlock)
                    bw.Write(arBytes)

                    If arBytes.Length < Me.fileBlock Then Exit Do

                Finally

                    arBytes = Nothing

                End Try
            Loop
        Finally
            bw.Close()
            br.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Takes a full path such as TempFileName; a missing file is simply ignored.
    ''' </summary>
    Public Sub RemoveTemporaryFile(ByRef fName As String)
        Dim fi As New System.IO.FileInfo(fName)
        If fi.Exists Then
            fi.Delete()
        End If
    End Sub

    '------------------------------------------------------
    'Now create read-only properties to return the values
    '------------------------------------------------------
    Public ReadOnly Property Contents() As Byte()
        Get
            ' Nothing until one of the Read methods has run; the array itself is returned, not a
            ' copy.
            Return _cont
        End Get
    End Property

    '------------------------------------------------------
    ' The following properties can be accessed publicly
    ' in read and write modes
    '------------------------------------------------------

    Public Property FileName() As String
        Get
            Return _fName
        End Get
        Set(ByVal Value As String)
            _fName = Value
        End Set
    End Property

    Public Property ContentType() As String
        Get
            Return _contType
        End Get
        Set(ByVal Value As String)
            _contType = Value
        End Set
    End Property

    Public Property Size() As Long
        Get
            Return _size
        End Get
        Set(ByVal Value As Long)
            _size = Value
        End Set
    End Property

End Class
