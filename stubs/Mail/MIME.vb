' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO

Namespace Limilabs.Mail.MIME

    ''' <summary>An attachment or inline part of a mail.</summary>
    Public Class MimeData

        Private ReadOnly _entity As MimeKit.MimeEntity
        Private _fileName As String
        Private _data As Byte()

        Friend Sub New(entity As MimeKit.MimeEntity)
            _entity = entity
            Dim name As String = Nothing
            If TypeOf entity Is MimeKit.MimePart Then
                name = DirectCast(entity, MimeKit.MimePart).FileName
            Else
                If entity.ContentDisposition IsNot Nothing Then name = entity.ContentDisposition.FileName
                If String.IsNullOrEmpty(name) Then name = entity.ContentType.Name
            End If
            _fileName = If(name, "")
        End Sub

        ''' <summary>Name from Content-Disposition / Content-Type, "" when there is none. Can be changed.</summary>
        Public Property FileName As String
            Get
                Return _fileName
            End Get
            Set(value As String)
                _fileName = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' FileName without folder parts and characters a file system refuses; for a nameless part with a
        ''' Content-ID that ID plus an extension for the content type; otherwise "".
        ''' </summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Dim name As String = _fileName
                If name = "" AndAlso Not String.IsNullOrEmpty(ContentId) Then name = ContentId & "." & Extension()
                name = name.Substring(Math.Max(name.LastIndexOf("/"c), name.LastIndexOf("\"c)) + 1)
                Dim chars = name.ToCharArray()
                For i As Integer = 0 To chars.Length - 1
                    If AscW(chars(i)) < 32 OrElse ":*?""<>|".IndexOf(chars(i)) >= 0 Then chars(i) = "_"c
                Next
                Return New String(chars).Trim().TrimEnd("."c)
            End Get
        End Property

        ''' <summary>Content-ID without the angle brackets, or Nothing.</summary>
        Public ReadOnly Property ContentId As String
            Get
                If String.IsNullOrEmpty(_entity.ContentId) Then Return Nothing
                Return _entity.ContentId
            End Get
        End Property

        Public ReadOnly Property ContentType As ContentType
            Get
                Return New ContentType(_entity.ContentType.MimeType.ToLowerInvariant())
            End Get
        End Property

        ''' <summary>The decoded content.</summary>
        Public ReadOnly Property Data As Byte()
            Get
                If _data Is Nothing Then
                    Using ms As New MemoryStream()
                        If TypeOf _entity Is MimeKit.MessagePart Then
                            Dim inner = DirectCast(_entity, MimeKit.MessagePart).Message
                            If inner IsNot Nothing Then inner.WriteTo(ms)
                        ElseIf TypeOf _entity Is MimeKit.MimePart Then
                            Dim content = DirectCast(_entity, MimeKit.MimePart).Content
                            If content IsNot Nothing Then content.DecodeTo(ms)
                        End If
                        _data = ms.ToArray()
                    End Using
                End If
                Return _data
            End Get
        End Property

        ''' <summary>Writes the decoded content to a file.</summary>
        Public Sub Save(fileName As String)
            File.WriteAllBytes(fileName, Data)
        End Sub

        Private Function Extension() As String
            Dim ext As String = Nothing
            If MimeKit.MimeTypes.TryGetExtension(_entity.ContentType.MimeType, ext) AndAlso Not String.IsNullOrEmpty(ext) Then
                Return ext.TrimStart("."c)
            End If
            Return _entity.ContentType.MediaSubtype.ToLowerInvariant()
        End Function

    End Class

    ''' <summary>Content type of a part; ToString gives "type/subtype".</summary>
    Public Class ContentType

        Private ReadOnly _mimeType As String

        Friend Sub New(mimeType As String)
            _mimeType = mimeType
        End Sub

        Public Overrides Function ToString() As String
            Return _mimeType
        End Function

    End Class

    ''' <summary>The MIME tree of a mail; only its root headers are offered.</summary>
    Public Class MimeDocument

        Friend Sub New(headers As MimeKit.HeaderList)
            Root = New MimeBase(headers)
        End Sub

        Public ReadOnly Property Root As MimeBase

    End Class

    Public Class MimeBase

        Friend Sub New(headers As MimeKit.HeaderList)
            Me.Headers = New HeaderCollection(headers)
        End Sub

        Public ReadOnly Property Headers As HeaderCollection

    End Class

    Public Class HeaderCollection

        Private ReadOnly _headers As MimeKit.HeaderList

        Friend Sub New(headers As MimeKit.HeaderList)
            _headers = headers
        End Sub

        ''' <summary>Value of the first header of that name (case-insensitive), Nothing when absent.</summary>
        Default Public ReadOnly Property Item(name As String) As String
            Get
                Dim index As Integer = _headers.IndexOf(name)
                If index < 0 Then Return Nothing
                Return _headers(index).Value.Trim()
            End Get
        End Property

    End Class

End Namespace
