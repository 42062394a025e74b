' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Limilabs.Mail.Templates

    ''' <summary>
    ''' A text with [Name] placeholders. A placeholder takes the value given with AddKey, else the public
    ''' field or property of that name of a DataFrom object (names case-insensitive). Unknown [names] stay.
    ''' A key that includes the brackets (AddKey("[% X %]", v)) replaces exactly that text.
    ''' </summary>
    Public Class Template

        Private ReadOnly _text As String
        Private ReadOnly _keys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _data As New List(Of Object)

        Private Sub New(text As String)
            _text = If(text, "")
        End Sub

        Public Shared Function Create(template As String) As Template
            Return New Template(template)
        End Function

        ''' <summary>Reads the template file: UTF-8 (BOM honoured), or Latin-1 when the bytes are not UTF-8.</summary>
        Public Shared Function FromFile(fileName As String) As Template
            Dim bytes = File.ReadAllBytes(fileName)
            Dim text As String
            Try
                Using reader As New StreamReader(New MemoryStream(bytes), New UTF8Encoding(False, True), True)
                    text = reader.ReadToEnd()
                End Using
            Catch ex As DecoderFallbackException
                text = Encoding.GetEncoding(28591).GetString(bytes)
            End Try
            Return New Template(text)
        End Function

        Public Function DataFrom(data As Object) As Template
            If data IsNot Nothing Then _data.Insert(0, data)
            Return Me
        End Function

        Public Function AddKey(key As String, value As String) As Template
            If key IsNot Nothing Then _keys(key) = value
            Return Me
        End Function

        Public Function Render() As String
            Return Regex.Replace(_text, "\[([^\[\]\r\n]+)\]",
                Function(m As Match)
                    Dim value As String = Nothing
                    ' A key given with its brackets, e.g. AddKey("[% TicketID %]", ...), matches that exact text.
                    If _keys.TryGetValue(m.Value, value) Then Return If(value, "")
                    If Lookup(m.Groups(1).Value.Trim(), value) Then Return value
                    Return m.Value
                End Function)
        End Function

        Private Function Lookup(name As String, ByRef value As String) As Boolean
            If _keys.TryGetValue(name, value) Then
                value = If(value, "")
                Return True
            End If
            For Each source In _data
                ' An exact-case match wins over one that differs only in case.
                Dim found As MemberInfo = Nothing
                For Each member In source.GetType().GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                    If Not String.Equals(member.Name, name, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim prop = TryCast(member, PropertyInfo)
                    If Not (TypeOf member Is FieldInfo OrElse (prop IsNot Nothing AndAlso prop.CanRead AndAlso prop.GetIndexParameters().Length = 0)) Then Continue For
                    If found Is Nothing OrElse member.Name = name Then found = member
                Next
                If TypeOf found Is FieldInfo Then
                    value = Convert.ToString(DirectCast(found, FieldInfo).GetValue(source))
                    Return True
                ElseIf found IsNot Nothing Then
                    value = Convert.ToString(DirectCast(found, PropertyInfo).GetValue(source, Nothing))
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
